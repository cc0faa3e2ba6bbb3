''' <summary>
''' Pairs an integer ID with a display name, and both can be read and written. ToString returns only
''' the name, so a list control holding ListItem objects shows the name while keeping the ID with
''' it.
''' </summary>
Public Class ListItem

    Private mID As Integer
    Private mName As String

    Public Sub New(ByVal ID As Integer, ByVal Name As String)
        mID = ID
        mName = Name
    End Sub
    Public Sub New()
    End Sub

    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal value As Integer)
            mID = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return mName
    End Function

End Class
