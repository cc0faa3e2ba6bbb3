Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' What every test of the alert client stands on: the RPOS6 connection settings in the (Mono)
''' registry pointing at the SQL Server stand-in (127.0.0.1,1433, catalogs Medishopdb and RPOSTracDB
''' loaded from 007's db/), the TA server / SAM stand-in in-process on 127.0.0.1:18707 (the address in
''' the shipped TACC_Config.XML), and the start's own first steps: LoadFromXML and createconnection.
''' </summary>
Public Class AlertEnv
    Implements IDisposable
    Public Shared ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), "tacc-tadata-" & Process.GetCurrentProcess().Id)
    Private ReadOnly server As TAServer.TAServerHost
    Private Shared loaded As Boolean

    Public Sub New()
        If Not loaded Then
            ' The catalogs are shared by the parts: load 007's tables and functions anew, once.
            Dim repo = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", ".."))
            Dim db = Path.Combine(repo, "007_WindowsApplication1", "db")
            Using p = Process.Start(New ProcessStartInfo("bash", String.Format("""{0}"" start ""Medishopdb={1}"" ""Medishopdb={2}"" ""RPOSTracDB={3}"" ""RPOSTracDB={4}"" ""RPOSTracDB={5}""",
                    Path.Combine(repo, "stubs", "SqlServer", "sqlserver.sh"), Path.Combine(db, "Medishopdb.sql"), Path.Combine(db, "Medishopdb.pg.sql"),
                    Path.Combine(db, "RPOSTracDB.sql"), Path.Combine(db, "RPOSTracDB.pg.sql"), Path.Combine(repo, "stubs", "Accounts", "Accounts.sql"))) With {.UseShellExecute = False})
                p.WaitForExit()
            End Using
            loaded = True
        End If
        Using k = Registry.CurrentUser.CreateSubKey("Software\AlreLin_RPOS6")
            k.SetValue("DataSourceConnectInstanceName", "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"))
            k.SetValue("Pwd", If(Environment.GetEnvironmentVariable("SQLSERVER_PASSWORD"), "sa"))
        End Using
        server = New TAServer.TAServerHost(18707, DataDir)
        server.Start()
        CommonVariable.STR_MYAPP_PATH = Application.StartupPath
        CommonVariable.clsprs.LoadFromXML()
        CommonVariable.clsprs.createconnection()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
        Try : Directory.Delete(DataDir, True) : Catch : End Try
    End Sub

    ''' <summary>Empties the given main-catalog tables and the stand-in's data folder.</summary>
    Public Shared Sub Reset(ParamArray tables() As String)
        For Each t In tables
            Exec("delete from " & t)
        Next
        For Each f In Directory.GetFiles(DataDir)
            File.Delete(f)
        Next
    End Sub

    Public Shared Sub Exec(ByVal sql As String)
        Assert.True(CommonVariable.SQLCONN.ExecuteQry(sql, True, Nothing, 30), "SQL failed: " & sql)
    End Sub

    Public Shared Function Value(ByVal sql As String) As Object
        Return CommonVariable.SQLCONN.GetValueFromTbl(sql, True, Nothing, 30)
    End Function

    Public Shared Function Rows(ByVal sql As String) As DataTable
        Dim dt As DataTable = CommonVariable.SQLCONN.GetDataTable(sql, Nothing)
        Assert.NotNull(dt)
        Return dt
    End Function

    ''' <summary>Writes a file the TA server stand-in serves (config.xml, trigger.xml, gst.json).</summary>
    Public Shared Sub Give(ByVal name As String, ByVal text As String)
        File.WriteAllText(Path.Combine(DataDir, name), text)
    End Sub

    ''' <summary>The requests the TA server stand-in kept: "path?query TAB body" lines.</summary>
    Public Shared Function Posted() As String()
        Dim f As String = Path.Combine(DataDir, "posted.txt")
        Return If(File.Exists(f), File.ReadAllLines(f), New String() {})
    End Function

    ''' <summary>Text appended to the program's ErrorLog.txt while <paramref name="act"/> ran.</summary>
    Public Shared Function LogOf(ByVal act As Action) As String
        Dim f As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt")
        Dim before As Long = If(File.Exists(f), New FileInfo(f).Length, 0)
        act()
        If Not File.Exists(f) Then Return ""
        Using s As New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            s.Position = before
            Return New StreamReader(s).ReadToEnd()
        End Using
    End Function

    ''' <summary>Runs <paramref name="act"/> while a timer closes any message box (recording its text)
    ''' and hands every other new window to <paramref name="onWindow"/> once.</summary>
    Public Shared Function WithWindows(ByVal act As Action, Optional ByVal onWindow As Action(Of Form) = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        Dim handled As New HashSet(Of Form)
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f.GetType().FullName.Contains("MessageBox") Then
                                       seen.Add("box:" & String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text)))
                                       f.Close()
                                   ElseIf onWindow IsNot Nothing AndAlso f.Modal AndAlso handled.Add(f) Then
                                       seen.Add("window:" & f.GetType().Name)
                                       onWindow(f)
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            act()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Return seen
    End Function
End Class

<CollectionDefinition("alert client")>
Public Class AlertCollection
    Implements ICollectionFixture(Of AlertEnv)
End Class
