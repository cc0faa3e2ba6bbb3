Imports System.IO
Imports Microsoft.Win32

' The tests share the module state of common_connection and ModConnectionDb: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' 001 as the programs join it: the RPOS6 server settings in the registry, initializeConnectionObject,
' then ModConnectionDb's Con (medishopdb) on the SQL Server stand-in (127.0.0.1,1433, login sa),
' which the test script starts before the tests.
Public Class SupportHelpingTests
    Implements IDisposable

    ''' <summary>
    ''' The process id keeps the table name apart from runs in other processes on the same server;
    ''' inside one run every test reuses the name, so each test depends on Dispose dropping the
    ''' table.
    ''' </summary>
    Private ReadOnly table As String = "sh_test_" & Process.GetCurrentProcess().Id
    ''' <summary>
    ''' Set before the CREATE runs, so Dispose drops the table even when an assertion after the
    ''' CREATE fails.
    ''' </summary>
    Private created As Boolean

    ''' <summary>
    ''' This is the same path that ErrorHandler builds, so the tests read the very file that
    ''' WriteErrorLog appends to.
    ''' </summary>
    Private Shared ReadOnly LogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt")

    Public Sub New()
        ' The values are written before initializeConnectionObject reads them. The environment
        ' variables let the test script move the port or the password, with 1433 and sa as the
        ' fallback.
        Using k = Registry.CurrentUser.CreateSubKey("Software\AlreLin_RPOS6")
            k.SetValue("DataSourceConnectInstanceName", "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"))
            k.SetValue("Pwd", If(Environment.GetEnvironmentVariable("SQLSERVER_PASSWORD"), "sa"))
        End Using
        Assert.True(initializeConnectionObject("RPOS6"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The result of the drop is not asserted, so cleanup cannot turn a passing test into a
        ' failing one.
        If created Then Con.ExecuteQry("DROP TABLE " & table)
    End Sub

    Private Sub CreateTable()
        created = True
        ' Each assert stops the test at once when its statement returns False, instead of letting
        ' the later reads fail without a clear cause.
        Assert.True(ExecuteQry("CREATE TABLE " & table & " (item varchar(30), qty int)"))
        Assert.True(ExecuteQry("INSERT INTO " & table & " (item, qty) VALUES ('Paracetamol 500', 12)"))
    End Sub

    <Fact>
    Public Sub GetValueFromTblReadsTheFirstValueThroughARecordset()
        CreateTable()
        ' The second read goes through a separate ADODB connection built from Con's connection
        ' string, so the same row is reached by another route.
        Assert.Equal(12, CInt(GetValueFromTbl("SELECT qty FROM " & table & " WHERE item = 'Paracetamol 500'")))
        Dim ado As New ADODB.Connection With {.ConnectionString = Con.ConnectionString}
        Assert.Equal("Paracetamol 500", GetValueFromTbl("SELECT item FROM " & table, ado))
    End Sub

    <Fact>
    Public Sub GetValueFromTblIsNothingForNoRowAndForAnErrorWhichIsLogged()
        CreateTable()
        ' A WHERE that matches no row makes ExecuteScalar return Nothing, without any error being
        ' logged.
        Assert.Null(GetValueFromTbl("SELECT qty FROM " & table & " WHERE item = 'none'"))
        ' Only the text appended after this point is searched, so entries from earlier tests
        ' cannot satisfy the check; a missing file counts as length 0.
        Dim before As Long = If(File.Exists(LogFile), New FileInfo(LogFile).Length, 0)
        Assert.Null(GetValueFromTbl("SELECT qty FROM sh_no_such_table"))
        Assert.Contains("GetvalueFromTbl", File.ReadAllText(LogFile).Substring(CInt(before)))
    End Sub

    <Fact>
    Public Sub ExecuteQryRunsOnTheGivenConnectionAndReturnsTrue()
        ' The connection gets its own application name. The read through Con afterwards finds the
        ' new table, which shows that both connections reach the same catalog.
        Dim other As New classConnection("medishopdb", False, "SupportHelping.Tests")
        created = True
        Assert.True(ExecuteQry("CREATE TABLE " & table & " (item varchar(30), qty int)", other))
        Assert.True(ExecuteQry("INSERT INTO " & table & " (item, qty) VALUES ('Crocin', 3)", other))
        Assert.Equal(3, CInt(Con.GetValueFromTbl("SELECT qty FROM " & table)))
        ' classConnection's own ExecuteQry logs a failing statement and returns False.
        Assert.False(other.ExecuteQry("INSERT INTO sh_no_such_table VALUES (1)"))
    End Sub

    <Fact>
    Public Sub GetInstanceNameIsTheLocalSettingOrLocalhost()
        ' The value is set to "" rather than deleted, so an empty setting must also give the
        ' fallback.
        setLocalData("datasourcename", "127.0.0.1,1433", "LOCAL")
        Assert.Equal("127.0.0.1,1433", GetInstanceName())
        setLocalData("datasourcename", "", "LOCAL")
        Assert.Equal("localhost", GetInstanceName())
    End Sub

    <Fact>
    Public Sub LocalDataRoundTripsAndIsEmptyWhenAbsent()
        ' The test also checks the two ways a value can be absent: a name that is missing from an
        ' existing section, and a section that was never created.
        setLocalData("SHTestKey", "value 1", "SHTEST")
        Assert.Equal("value 1", getLocalData("SHTestKey", "SHTEST"))
        Assert.Equal("", getLocalData("NoSuchKey", "SHTEST"))
        Assert.Equal("", getLocalData("SHTestKey", "NOSUCHSECTION"))
    End Sub

    <Fact>
    Public Sub InitializeConnectionObjectKnowsRPOS6AndRefusesAnUnknownProduct()
        ' getConnectionString reads the module state that the constructor's
        ' initializeConnectionObject call stored, so DataSource repeats the registry value written
        ' there.
        Dim cs As New SqlClient.SqlConnectionStringBuilder(getConnectionString("medishopdb", "KDS"))
        Assert.Equal("127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433"), cs.DataSource)
        Assert.Equal("medishopdb", cs.InitialCatalog)
        Assert.Equal("sa", cs.UserID)
        Assert.Equal("KDS", cs.ApplicationName)
        ' An unknown product returns False from the Select before any module state changes, so the
        ' server settings from the constructor stay in place for the tests that follow.
        Assert.False(initializeConnectionObject("RPOS5"))
    End Sub

    <Fact>
    Public Sub WriteErrorLogAppendsAndReturnsInBothForms()
        ' stopRun is True in both forms, and the test still reaches its read of the file. The
        ' second form joins msg and detail with one space.
        WriteErrorLog("note from test", True, "Tests", "Method1", True)
        WriteErrorLog("Tests", "Method2", "error from test", "detail", True)
        Dim log As String = File.ReadAllText(LogFile)
        Assert.Contains("ERROR Tests.Method1: note from test", log)
        Assert.Contains("ERROR Tests.Method2: error from test detail", log)
    End Sub

    <Fact>
    Public Sub FndecriptDecryptsAValueMadeForItsKey()
        ' The same hex gives a different text under another key. "not hex" has seven characters,
        ' so the even-length check refuses it before any hex parsing happens.
        Assert.Equal("CLIENT", fndecript("7F080C061C0D", "<DECRYPTION_KEY>"))
        Assert.NotEqual("CLIENT", fndecript("7F080C061C0D", "<decrypt-key>"))
        Assert.Equal("", fndecript(DBNull.Value, "<DECRYPTION_KEY>"))
        Assert.Equal("", fndecript("not hex", "<DECRYPTION_KEY>"))
    End Sub
End Class
