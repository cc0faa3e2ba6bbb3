''' <summary>
''' The dashboard's start, and the program folder under which it writes its chart page
''' (Resources\Dashboard\Index.html and Data\myGraph.xml).
''' </summary>
Module ModAppPath
    Public AppPath As String

    Public Sub getAppPath()
        AppPath = Application.StartupPath
    End Sub

    <STAThread()>
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New frmDashboard)
    End Sub
End Module
