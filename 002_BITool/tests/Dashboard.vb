Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports Infragistics.Win.UltraWinExplorerBar
Imports Infragistics.Win.UltraWinGrid

' The form and its message boxes live on one thread, so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The dashboard's catalog for the tests: the registry settings of RPOS6 pointing at the SQL Server
''' stand-in, 002's schema with db/demo.sql loaded into medishopdb, and the chart data folder that
''' the build makes beside the program.
''' </summary>
Public Class DashboardData
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Program, "Resources", "Dashboard", "Data"))
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\AlreLin_RPOS6")
            k.SetValue("DataSourceConnectInstanceName", "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"))
            k.SetValue("Pwd", If(Environment.GetEnvironmentVariable("SQLSERVER_PASSWORD"), "sa"))
        End Using
        Dim repo = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", ".."))
        Dim db = Path.Combine(repo, "002_BITool", "db")
        Using p = Process.Start(New ProcessStartInfo("bash", String.Format("""{0}"" start ""medishopdb={1}"" ""medishopdb={2}""",
                Path.Combine(repo, "stubs", "SqlServer", "sqlserver.sh"), Path.Combine(db, "medishopdb.sql"), Path.Combine(db, "demo.sql"))) With {.UseShellExecute = False})
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("the SQL Server stand-in did not load 002's catalog")
        End Using
    End Sub
End Class

''' <summary>frmDashboard as the program creates it, with helpers that act on it as a user does.</summary>
Friend Module Dashboard
    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    ''' <summary>Texts of the message boxes shown (and closed) since Open.</summary>
    Friend ReadOnly Boxes As New List(Of String)
    Private Watcher As Timer

    ''' <summary>Creates and shows the form (its Load runs), closing any message box it shows.</summary>
    Function Open() As frmDashboard
        Boxes.Clear()
        If Watcher Is Nothing Then
            Watcher = New Timer With {.Interval = 100}
            AddHandler Watcher.Tick,
                Sub()
                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
                        Boxes.Add(CStr(box.GetType().GetField("msgbox_text", Any).GetValue(box)))
                        box.Close()
                    Next
                End Sub
            Watcher.Start()
        End If
        Dim f As New frmDashboard()
        f.Show()
        Application.DoEvents()
        ' getAppPath took the test host's folder: the chart files go beside BITool.exe instead.
        GetType(frmDashboard).Assembly.GetType("BITool.ModAppPath").GetField("AppPath").SetValue(Nothing, Program)
        Navigated.Clear()
        Dim web = GetType(WebBrowserBase).GetField("webHost", Any)
        web.SetValue(Ctl(f, "web"), New Engine(web.FieldType).GetTransparentProxy())
        Return f
    End Function

    ''' <summary>The addresses the form's browser was sent to since Open.</summary>
    Friend ReadOnly Navigated As New List(Of String)

    ''' <summary>Mono's WebBrowser hands navigation to an engine (Mono.WebBrowser.IWebBrowser) that
    ''' Debian does not ship; this one keeps the addresses it is sent to and does nothing else.</summary>
    Private Class Engine
        Inherits Runtime.Remoting.Proxies.RealProxy
        Public Sub New(t As Type)
            MyBase.New(t)
        End Sub
        Public Overrides Function Invoke(msg As Runtime.Remoting.Messaging.IMessage) As Runtime.Remoting.Messaging.IMessage
            Dim c = CType(msg, Runtime.Remoting.Messaging.IMethodCallMessage)
            Dim t = CType(c.MethodBase, MethodInfo).ReturnType
            Dim ret As Object = If(t.IsValueType AndAlso t IsNot GetType(Void), Activator.CreateInstance(t), Nothing)
            If c.MethodName = "get_Navigation" Then ret = New Engine(t).GetTransparentProxy()
            If c.MethodName = "Go" Then Navigated.Add(CStr(c.GetArg(0)))
            Return New Runtime.Remoting.Messaging.ReturnMessage(ret, Nothing, 0, c.LogicalCallContext, c)
        End Function
    End Class

    Function Ctl(f As Form, name As String) As Object
        Return f.Controls.Find(name, True)(0)
    End Function

    Function Bar(f As Form) As UltraExplorerBar
        Return Ctl(f, "ExpBar")
    End Function

    Function Grid(f As Form) As UltraGrid
        Return Ctl(f, "grdData1")
    End Function

    ''' <summary>A click on dashboard item <paramref name="key"/>: it becomes ActiveItem, then the
    ''' bar raises ItemClick.</summary>
    Sub Click(f As Form, key As String)
        Dim b = Bar(f)
        Dim item = b.Groups.Cast(Of UltraExplorerBarGroup).SelectMany(Function(g) g.Items.Cast(Of UltraExplorerBarItem)).First(Function(i) i.Key = key)
        b.ActiveItem = item
        Raise(b, "ItemClickEvent", New ItemEventArgs(item))
    End Sub

    Sub Raise(source As Object, eventField As String, e As EventArgs)
        Dim d = CType(source.GetType().GetField(eventField, Any).GetValue(source), [Delegate])
        d?.DynamicInvoke(source, e)
    End Sub

    ''' <summary>A key pressed on the form (KeyPreview) or on one of its controls.</summary>
    Sub Press(c As Control, key As Keys)
        GetType(Control).GetMethod("OnKeyDown", Any).Invoke(c, {New KeyEventArgs(key)})
    End Sub

    Function Field(f As Form, name As String) As Object
        Return f.GetType().GetField(name, Any).GetValue(f)
    End Function

    ''' <summary>The folder of BITool.exe (copied beside the tests).</summary>
    Friend ReadOnly Program As String = Path.GetDirectoryName(GetType(frmDashboard).Assembly.Location)

    ''' <summary>The chart files as GenerateXML and HeadPage write them beside the program.</summary>
    Function ChartFile(name As String) As String
        Return File.ReadAllText(Path.Combine(Program, "Resources", "Dashboard", name))
    End Function

    Function Column(f As Form, col As String) As List(Of String)
        Dim t = CType(Grid(f).DataSource, DataTable)
        Return t.Rows.Cast(Of DataRow).Select(Function(r) r(col).ToString()).ToList()
    End Function
End Module
