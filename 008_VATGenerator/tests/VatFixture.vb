Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32
Imports NPOI.HSSF.UserModel
Imports VATGenerator

''' <summary>
''' The program as its start joins it: the SQL Server stand-in with 008's schema (catalog VATDB),
''' the RPOS6 server setting and the Excel key in Mono's registry, the vbnc and shell stand-ins on
''' PATH, and frmMain (the default instance) shown with the three start arguments' values.
''' </summary>
Public Class VatFixture
    Implements IDisposable

    ''' <summary>
    ''' Climbs five directories from the test output folder to the repository root, and every stubs
    ''' and 008_VATGenerator path below is built from it, so changing how deep the build output sits
    ''' breaks all of them.
    ''' </summary>
    Public Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", ".."))
    ''' <summary>
    ''' The constructor points SHELL_STANDIN_LOG at this file and deletes it, so the shell-opening
    ''' tests read only lines written during this run.
    ''' </summary>
    Public Shared ReadOnly ShellLog As String = Path.Combine(Path.GetTempPath(), "vat-shell.log")
    Public Const Pwd As String = "<db-password>"
    ''' <summary>
    ''' Falls back to 1433 when SQLSERVER_PORT is unset, and both the registry instance name and the
    ''' Sql connection string use it, so they name the same server.
    ''' </summary>
    Public ReadOnly Port As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")

    ''' <summary>
    ''' The order matters: environment and PATH first, then the database script runs to completion,
    ''' then registry keys and seed rows, then the program's globals, and only then is frmMain
    ''' shown, so its Load finds everything ready.
    ''' </summary>
    Public Sub New()
        ' The entries are prepended with ':' separators, so these directories are searched before
        ' any other vbnc or shell commands on PATH.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Repo, "stubs", "vbnc") & ":" & Path.Combine(Repo, "stubs", "Shell") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("SHELL_STANDIN_LOG", ShellLog)
        File.Delete(ShellLog)
        Environment.SetEnvironmentVariable("SQLSERVER_PASSWORD", Pwd)
        Dim db As String = Path.Combine(Repo, "008_VATGenerator", "db")
        ' Both schema files are passed as VATDB=file pairs after 'start', so both load into the
        ' VATDB catalog, and WaitForExit blocks until the script has finished.
        Dim p = Process.Start(New ProcessStartInfo("bash", """" & Path.Combine(Repo, "stubs", "SqlServer", "sqlserver.sh") & """ start VATDB=""" & Path.Combine(db, "vatgenerator.sql") & """ VATDB=""" & Path.Combine(db, "crosstab_view.pg.sql") & """") With {.UseShellExecute = False})
        p.WaitForExit()
        Using k = Registry.CurrentUser.CreateSubKey("Software\AlreLin_RPOS6")
            ' The value uses the 'host,port' data source form that SqlClient accepts.
            k.SetValue("DataSourceConnectInstanceName", "127.0.0.1," & Port)
        End Using
        ' Only the key's existence is needed: it is created and closed at once, with no values.
        Registry.ClassesRoot.CreateSubKey("Excel.Application").Close()
        ' Truncating first leaves exactly one form row, KARNATAKA in INDIA, which the start and
        ' settings tests expect.
        Sql("TRUNCATE TABLE VAT_FORMS")
        Sql("INSERT INTO VAT_FORMS (VF_FORM_NAME, VF_COUNTRY) VALUES ('KARNATAKA', 'INDIA')")
        Sql("INSERT INTO med_tax_mast VALUES ('T1', 5, 2, 1), ('T2', 14.5, 2, 1)")
        ' Shop name stored encrypted as the product keeps it (key LAMBENT).
        Sql("INSERT INTO med_shop_mast (MSM_SHOP_NAME, msm_shop_addr1, MSM_VAT_TIN) VALUES ('" & Encrypt("City Pharmacy", "LAMBENT") & "', 'MG Road', '29123456789')")
        ' These globals are set before Show so that frmMain's load sees them, and is_consolidated
        ' is what the tests check through the visible Consolidate button.
        PRODUCT_NAME = "RPOS6" : dbname = "VATDB" : is_consolidated = True
        ' The timer is started before Show so that dialogs raised during load are answered too.
        AutoCloseDialogs()
        Main.Show()
        Application.DoEvents()
    End Sub

    Public ReadOnly Property Main As frmMain
        Get
            ' The My.Forms default instance is created on first access and returned unchanged
            ' afterwards, so every test drives the same shown window and shares its state.
            Return Global.VATGenerator.My.MyProject.Forms.frmMain
        End Get
    End Property

    ''' <summary>
    ''' Each call opens its own connection as sa and runs the text as given, with no parameters, so
    ''' callers must double any quotes inside values.
    ''' </summary>
    Public Sub Sql(ByVal text As String)
        Using cn As New SqlConnection("data source=127.0.0.1," & Port & ";Initial Catalog=VATDB;User Id=sa;Password=" & Pwd & ";")
            cn.Open()
            Using cmd As New SqlCommand(text, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Each UTF-8 byte is XORed with the low byte of the key character at the same position,
    ''' cycling the key, and is written as two uppercase hex digits; for example, byte 0x41 with key
    ''' char 0x4C gives "0D". An empty plain text gives an empty string.
    ''' </summary>
    Public Shared Function Encrypt(ByVal plain As String, ByVal key As String) As String
        Dim b = Text.Encoding.UTF8.GetBytes(plain)
        Return String.Concat(b.Select(Function(x, i) (x Xor (AscW(key(i Mod key.Length)) And &HFF)).ToString("X2")))
    End Function

    ''' <summary>Message boxes and dialogs the jobs open are answered with OK after they appear.</summary>
    Public Shared Sub AutoCloseDialogs()
        ' A Windows Forms timer ticks on the UI thread, so it fires only while a message loop
        ' runs, such as inside a modal dialog's loop or DoEvents.
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               ' ToList copies the open forms first, because Close removes a form
                               ' from OpenForms during the loop.
                               For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   ' VatSettings is skipped so the settings test can drive that
                                   ' dialog itself. Setting DialogResult to OK before Close makes
                                   ' ShowDialog return OK.
                                   If f.Modal AndAlso Not TypeOf f Is VatSettings Then f.DialogResult = DialogResult.OK : f.Close()
                               Next
                           End Sub
        t.Start()
    End Sub

    ''' <summary>
    ''' FileShare.ReadWrite lets this open a workbook the program may still hold. It returns Nothing
    ''' for a missing row or cell, a Double for numbers or numeric formulas, and otherwise the
    ''' string value.
    ''' </summary>
    Public Shared Function Cell(ByVal xls As String, ByVal sheet As String, ByVal addr As String) As Object
        Using fs As New FileStream(xls, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim ref As New NPOI.SS.Util.CellReference(addr)
            ' CellReference turns an address such as "F9" into zero-based row 8 and column 5, and
            ' ?. turns a missing row into Nothing.
            Dim c = New HSSFWorkbook(fs).GetSheet(sheet).GetRow(ref.Row)?.GetCell(ref.Col)
            If c Is Nothing Then Return Nothing
            ' A formula is read from its cached result, so the value is the one the writer last
            ' computed; nothing is recalculated here.
            If c.CellType = NPOI.SS.UserModel.CellType.Numeric OrElse (c.CellType = NPOI.SS.UserModel.CellType.Formula AndAlso c.CachedFormulaResultType = NPOI.SS.UserModel.CellType.Numeric) Then Return c.NumericCellValue
            Return c.StringCellValue
        End Using
    End Function

    ''' <summary>
    ''' Nothing is torn down: the database rows, registry keys and window stay as they are after the
    ''' collection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>
''' Every class marked Collection("vat") shares one VatFixture built once, and xUnit runs tests in a
''' collection one at a time, which the shared default form depends on.
''' </summary>
<CollectionDefinition("vat")>
Public Class VatCollection
    Implements ICollectionFixture(Of VatFixture)
End Class
