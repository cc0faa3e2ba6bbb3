Imports System.Data.SqlClient
Imports System.Reflection

' The form and its message boxes live on one thread, so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: the SQL Server stand-in's settings and test data, the start of frmKDS behind its
''' licence check, access to frmKDS's own (private) members, and the closing of message boxes.
''' </summary>
Friend Module Kds
    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
    Private ReadOnly App As Assembly = GetType(frmKDS).Assembly
    ''' <summary>Texts of the message boxes shown (and closed) since the last Reset.</summary>
    Friend ReadOnly Boxes As New List(Of String)
    Private Watcher As Timer
    Friend Today As Date
    Private Loaded As Boolean

    ''' <summary>Points RPOS6 at the stand-in, prepares the application as frmKDS_Load does, and
    ''' empties the tables, leaving the masters and settings of one restaurant.</summary>
    Sub Reset()
        If Not Loaded Then
            ' The catalog medishopdb is shared by the parts: load 006's tables and procedure anew.
            Dim repo = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", ".."))
            Dim db = IO.Path.Combine(repo, "006_KDS", "db")
            Using p = Process.Start(New ProcessStartInfo("bash", String.Format("""{0}"" start ""medishopdb={1}"" ""medishopdb={2}""",
                    IO.Path.Combine(repo, "stubs", "SqlServer", "sqlserver.sh"), IO.Path.Combine(db, "medishopdb.sql"), IO.Path.Combine(db, "usp_GetStoreDate.pg.sql"))) With {.UseShellExecute = False})
                p.WaitForExit()
            End Using
            Loaded = True
        End If
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\AlreLin_RPOS6")
            k.SetValue("DataSourceConnectInstanceName", "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"))
            k.SetValue("Pwd", If(Environment.GetEnvironmentVariable("SQLSERVER_PASSWORD"), "sa"))
        End Using
        InitApplicationPrep("RPOS6")
        initializeConnectionObject("RPOS6")
        For Each t In {"med_kot_hdr", "med_kot_dtl", "med_Kot_Group", "Med_Table_Mast", "RSM_EMPLOYEE_MASTER", "med_item_hdr", "med_bill_hdr",
                       "med_bill_dtl", "med_order_type", "med_track_status", "med_seq_mast", "med_config", "med_category_dtl", "med_addon_lic_mast"}
            Exec("delete from " & t)
        Next
        Today = CDate(Value("select convert(varchar(10),getdate(),101)"))
        Exec("insert into Med_Table_Mast values (1, 'T1', null), (2, 'T2', null)")
        Exec("insert into RSM_EMPLOYEE_MASTER values (1, 'anil'), (2, 'bina'), (3, 'ravi')")
        Exec("insert into med_category_dtl values (1, 'Food', 'MIH_CATEGORY_1'), (2, 'Drinks', 'MIH_CATEGORY_1')")
        Exec("insert into med_item_hdr (MIH_ITEM_CODE, mih_item_name, MIH_CATEGORY_1) values (10, 'Dosa', 1), (11, 'Tea', 2), (12, 'Vada', 1)")
        Exec("insert into med_order_type values (1, 'Dine In', 'A', 1), (2, 'Take Away', 'A', 1), (3, 'Delivery', 'A', 1)")
        For Each s In {"ITEWISEKDS", "MOBILEUSER", "KDSCAN", "KDSTIMER", "KDSMAICAT", "KDSCAT", "KDSORDTYPE", "LODCANBIL"}
            Exec("insert into med_seq_mast values (@p0, @p1)", s, If(s = "KDSTIMER", 30, If(s = "KDSORDTYPE" Or s = "ITEWISEKDS", 1, 0)))
        Next
        Exec("insert into med_config values (303, 5, 0)")
        Boxes.Clear()
    End Sub

    ''' <summary>A KOT of today: header, group row and its lines given as (item code, qty, status, track status).</summary>
    Sub Kot(no As Integer, table As Integer, stew As Integer, lines(,) As Object, Optional note As String = Nothing, Optional modified As Integer = 0)
        Exec("insert into med_kot_hdr (mkh_kot_no, mkh_date, mkh_stew_id, mkh_table_no, mkh_kitchen_note, mkh_waiter_no, mkh_orderRef_no, mkh_Kot_modified) values (@p0, @p1, @p2, @p3, @p4, 3, @p0, @p5)",
             no, Today, stew, table, If(note, CObj(DBNull.Value)), modified)
        Exec("insert into med_Kot_Group values (@p0, @p1, 1)", no, Today)
        For i = 0 To lines.GetUpperBound(0)
            Exec("insert into med_kot_dtl (mkd_date, mkd_stew_id, mkd_kot_no, mkd_qty, mkd_modifier, mkd_status, mkd_item_code, mkd_item_remarks, mkd_track_status, mkd_order_serve) values (@p0, @p1, @p2, @p3, 0, @p4, @p5, '', @p6, 1)",
                 Today, stew, no, lines(i, 1), lines(i, 2), lines(i, 0), lines(i, 3))
        Next
    End Sub

    ''' <summary>A bill of today of another order type, with its track row and lines (item code, qty).</summary>
    Sub Bill(no As Integer, orderType As Integer, user As String, lines(,) As Object)
        Exec("insert into med_bill_hdr (mbh_bill_no, mbh_pbill_no, mbh_token_no, mbh_bill_status, MBH_LOG_ID, mbh_order_type, MBH_BILL_NARRATION, mbh_bill_date) values (@p0, @p1, 0, 'A', @p2, @p3, '', @p4)",
             no, no + 1000, user, orderType, Today)
        Exec("insert into med_track_status (mts_bill_no, mts_status, mts_closed) values (@p0, 1, 0)", no)
        For i = 0 To lines.GetUpperBound(0)
            Exec("insert into med_bill_dtl (mbd_bill_no, mbd_item_qty, mbd_modifier, mbd_item_code, mbd_item_remarks) values (@p0, @p1, 0, @p2, '')", no, lines(i, 1), lines(i, 0))
        Next
    End Sub

    Sub Setting(name As String, v As Integer)
        Exec("update med_seq_mast set msqm_tran_slno = @p1 where msqm_tran_type = @p0", name, v)
    End Sub

    Sub Exec(sql As String, ParamArray values() As Object)
        Using cn As New SqlConnection(getConnectionString("medishopdb", "KDS.Tests")), cmd As New SqlCommand(sql, cn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Function Value(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(getConnectionString("medishopdb", "KDS.Tests")), cmd As New SqlCommand(sql, cn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Runs ModConnection's ConnectionStr, as the start does before the licence check.</summary>
    Sub Connect(Optional client As Boolean = False)
        Dim m = App.GetType("KDS.ModConnection")
        m.GetField("Isclient", Any).SetValue(Nothing, client)
        m.GetMethod("ConnectionStr", Any).Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>Opens frmKDS and runs the steps of frmKDS_Load that follow CheckLicense(525). The
    ''' Load handler itself is taken off: its licence check refuses here and Ends the program.</summary>
    Function Start(Optional client As Boolean = False) As frmKDS
        WatchBoxes()
        Connect(client)
        Dim f As New frmKDS()
        Dim load = [Delegate].CreateDelegate(GetType(EventHandler), f, GetType(frmKDS).GetMethod("frmKDS_Load", Any))
        GetType(Form).GetEvent("Load").RemoveEventHandler(f, load)
        f.Show()
        For Each m In {"InitConfig", "DecideItemWiseKDS", "Designform", "LoadSubOrderTypeFilterData", "RefreshData"}
            Run(f, m)
        Next
        Return f
    End Function

    ''' <summary>Calls one of frmKDS's own methods.</summary>
    Function Run(f As Object, name As String, ParamArray args() As Object) As Object
        Return f.GetType().GetMethod(name, Any).Invoke(f, args)
    End Function

    ''' <summary>One of frmKDS's controls or fields.</summary>
    Function Member(f As Object, name As String) As Object
        Dim p = f.GetType().GetProperty(name, Any)
        Return If(p IsNot Nothing, p.GetValue(f), f.GetType().GetField(name, Any).GetValue(f))
    End Function

    ''' <summary>Card n's header, item or footer grid ("gridHeader", "grid", "gridFooter").</summary>
    Function Card(f As Object, kind As String, n As Integer) As DataGridView
        Return CType(Member(f, kind), DataGridView())(n)
    End Function

    ''' <summary>Picks a status in a grid's combo cell the way a user does: the cell's editing
    ''' combo is shown and its choice committed.</summary>
    Sub Pick(g As DataGridView, col As Integer, row As Integer, item As String)
        g.CurrentCell = g(col, row)
        g.BeginEdit(True)
        Commit(CType(g.EditingControl, ComboBox), item)
    End Sub

    ''' <summary>A click on a cell of one of the form's grids.</summary>
    Sub Click(g As DataGridView, col As Integer, row As Integer)
        GetType(DataGridView).GetMethod("OnCellClick", Any).Invoke(g, {New DataGridViewCellEventArgs(col, row)})
    End Sub

    ''' <summary>Picks an item of one of the form's combo boxes the way a user does.</summary>
    Sub Commit(combo As ComboBox, item As String)
        combo.SelectedItem = item
        GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Any).Invoke(combo, {EventArgs.Empty})
    End Sub

    ''' <summary>The number of cards on the panel.</summary>
    Function CardCount(f As Object) As Integer
        Dim g = CType(Member(f, "grid"), DataGridView())
        Return If(g Is Nothing OrElse Not CType(Member(f, "Panel1"), Panel).Controls.Contains(g(g.Length - 1)), 0, g.Length - 1)
    End Function

    ''' <summary>Closes every message box that the code shows, keeping its text in Boxes.</summary>
    Sub WatchBoxes()
        If Watcher IsNot Nothing Then Return
        Watcher = New Timer With {.Interval = 100}
        AddHandler Watcher.Tick,
            Sub()
                For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
                    Boxes.Add(CStr(box.GetType().GetField("msgbox_text", Any).GetValue(box)))
                    box.Close()
                Next
            End Sub
        Watcher.Start()
    End Sub
End Module
