' Stand-in for the ADODB COM library (Microsoft ActiveX Data Objects), which is not to be had here:
' Connection and a read-only Recordset with the members that 001 SupportHelping calls
' (New, Open(source, activeConnection), BOF, Fields(i).Value). It runs the query through SqlClient
' against the same SQL Server (or the SQL Server stand-in) that the suite's classConnection uses.

''' <summary>An ADO connection; the recordset reads its ConnectionString (a SqlClient connection string).</summary>
Public Class Connection
    Public Property ConnectionString As String = ""
End Class

''' <summary>A static, read-only recordset positioned on its first record after Open.</summary>
Public Class Recordset
    Private tbl As DataTable

    ''' <summary>
    ''' Runs Source (SQL text) on ActiveConnection: an ADODB.Connection, a connection string, or any
    ''' object with a ConnectionString property (the suite's classConnection is passed as well).
    ''' </summary>
    Public Sub Open(ByVal Source As Object, ByVal ActiveConnection As Object)
        Dim connStr As String
        If TypeOf ActiveConnection Is String Then
            connStr = CStr(ActiveConnection)
        Else
            connStr = CStr(ActiveConnection.ConnectionString)
        End If
        Dim result As New DataTable
        Using cn As New SqlClient.SqlConnection(connStr)
            cn.Open()
            Using cmd As New SqlClient.SqlCommand(CStr(Source), cn)
                Using rd = cmd.ExecuteReader()
                    result.Load(rd)
                End Using
            End Using
        End Using
        tbl = result
    End Sub

    ''' <summary>True when the recordset holds no record (the cursor stays on the first one).</summary>
    Public ReadOnly Property BOF As Boolean
        Get
            Return tbl Is Nothing OrElse tbl.Rows.Count = 0
        End Get
    End Property

    Public ReadOnly Property Fields As Fields
        Get
            If tbl Is Nothing Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            Return New Fields(tbl)
        End Get
    End Property
End Class

''' <summary>The fields of the current (first) record.</summary>
Public Class Fields
    Private ReadOnly tbl As DataTable

    Friend Sub New(ByVal t As DataTable)
        tbl = t
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Field
        Get
            If Index < 0 OrElse Index >= tbl.Columns.Count Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.")
            If tbl.Rows.Count = 0 Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return New Field(tbl.Rows(0)(Index))
        End Get
    End Property
End Class

Public Class Field
    Private ReadOnly v As Object

    Friend Sub New(ByVal value As Object)
        v = value
    End Sub

    Public ReadOnly Property Value As Object
        Get
            Return v
        End Get
    End Property
End Class
