' Configures the SQL Server connections and runs queries for the rest of the program through the
' shared fields in CoMMonVariable. getInstanceName reads the registry to set INSTANCE, the
' tracking database name, the password, the product code and the date format for the configured
' PRODUCT_NAME, and also the alert instance when Migration_sts is set. DBConnection calls it and
' then builds the connection strings. GetValueFromTbl, ExecuteQry and GetDataTable use SQLCONN by
' default, open it on demand, replace the shared SQLCMD on each call and pass failures to
' WriteErrorLog, which ends the program.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.IO


Public Class classConnection
    Public Const HKEY_CLASSES_ROOT As Int32 = &H80000000
    Const PROCESS_QUERY_INFORMATION = 1024
    Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Long, ByVal lpExitCode As Long) As Long

    ''' <summary>
    ''' PRODUCT_NAME and dbname must be set beforehand, because getInstanceName branches on the
    ''' first and the main connection string uses the second. The connections are only configured
    ''' here, and the query helpers open them as they need to.
    ''' </summary>
    Public Sub DBConnection()
        Try
            SQLCONN = New SqlConnection
            TRAN_SQLCONN = New SqlConnection
            Alert_SQLCONN = New SqlConnection

            Call getInstanceName()
            With SQLCONN
                .ConnectionString = "data source=" & INSTANCE & ";Initial Catalog= " & dbname & ";User Id=sa;Password=" & Pwd & ";"
            End With

            SQLCMD = New SqlCommand
            ' CommandTimeout is in seconds, so 6000000 gives each command about 69 days.
            SQLCMD.CommandTimeout = 6000000
            SQLCMD.Connection = SQLCONN

            With TRAN_SQLCONN
                .ConnectionString = "data source=" & INSTANCE & ";Initial Catalog= " & TracDBName & ";User Id=sa;Password=" & Pwd & ";"
            End With

            SQLCMD = New SqlCommand
            SQLCMD.CommandTimeout = 6000000
            SQLCMD.Connection = SQLCONN

            ' Alert_SQLCONN gets a connection string only when Migration_sts is set; otherwise it
            ' stays an empty, unconfigured connection.
            If Migration_sts Then
                With Alert_SQLCONN
                    .ConnectionString = "data source=" & Alert_INSTANCE & ";Initial Catalog= LanmeTor;User Id=sa;Password=" & Pwd & ";"
                End With

                SQLCMD = New SqlCommand
                SQLCMD.CommandTimeout = 6000000
                SQLCMD.Connection = SQLCONN
            End If
        Catch ex As Exception
            ' Closes both main connections, shows the error and logs it, and WriteErrorLog then
            ' terminates the application.
            SQLCONN.Close()
            TRAN_SQLCONN.Close()
            MsgBox("Connection Creation Error - " & "[" & Err.Description & "]")
            Call ErrorHandler.WriteErrorLog("ModCoMMon", "DBConnection", Err.Description)
            End
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row from ExecuteScalar, or Nothing when the query
    ''' yields no rows. Passing boolClosecon as False leaves the connection open, so a run of
    ''' lookups can reuse it.
    ''' </summary>
    Function GetValueFromTbl(ByVal strQry As String, Optional ByVal conn As SqlConnection = Nothing, Optional ByVal boolClosecon As Boolean = True) As Object
        Dim objValue As Object = Nothing

        Try
            If conn Is Nothing Then conn = SQLCONN
            ' A connection is opened only when it is closed; any other state is used as it stands.
            If conn.State = ConnectionState.Closed Then conn.Open()
            SQLCMD = New SqlCommand(strQry, conn)
            SQLCMD.CommandTimeout = 6000000

            objValue = SQLCMD.ExecuteScalar

            If boolClosecon = True Then conn.Close()
        Catch objException As Exception
            MsgBox(objException.Message)
            Call ErrorHandler.WriteErrorLog("ModCoMMon", "GetValueFromTbl", Err.Description)
            conn.Close()
        End Try
        Return objValue
    End Function

    ''' <summary>
    ''' Runs a statement that returns no result. It honours boolClosecon in the same way as
    ''' GetValueFromTbl.
    ''' </summary>
    Sub ExecuteQry(ByVal strQry As String, Optional ByVal Conn As SqlConnection = Nothing, Optional ByVal boolClosecon As Boolean = True)
        Try
            If Conn Is Nothing Then Conn = SQLCONN
            If Conn.State = ConnectionState.Closed Then Conn.Open()
            SQLCMD = New SqlCommand(strQry, Conn)
            SQLCMD.CommandTimeout = 6000000
            SQLCMD.ExecuteNonQuery()

            If boolClosecon = True Then Conn.Close()
        Catch ex As Exception
            Conn.Close()
            Call ErrorHandler.WriteErrorLog("ModCoMMon", "ExecuteQry", Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the table from GetDataTable in a view. That call has already closed the connection.
    ''' </summary>
    Function GetDataView(ByVal strQry As String, Optional ByVal Conn As SqlConnection = Nothing) As DataView
        Dim objDV As New DataView(GetDataTable(strQry, Conn))
        Try
            Return objDV
        Catch objException As Exception
            MsgBox("GetDataTable : " & objException.Message)
            Conn.Close()
            Call ErrorHandler.WriteErrorLog("ModCoMMon", "GetDataTable", Err.Description)
            Return Nothing
        End Try
    End Function
    Function DataUpdate(ByVal dt As DataTable)
        Dim sadp As New SqlDataAdapter
        sadp.Update(dt)
        Return 0
    End Function

    ''' <summary>
    ''' Loads every row from a data reader into a new table. The connection is always closed
    ''' afterwards, whatever its state was before, so a caller that needs it open again relies on
    ''' the helpers reopening it.
    ''' </summary>
    Function GetDataTable(ByVal strQry As String, Optional ByVal Conn As SqlConnection = Nothing) As DataTable
        Try
            If Conn Is Nothing Then Conn = SQLCONN
            If Conn.State = ConnectionState.Closed Then Conn.Open()
            SQLCMD = New SqlCommand(strQry, Conn)
            SQLCMD.CommandTimeout = 6000000
            Dim objRD As SqlDataReader
            objRD = SQLCMD.ExecuteReader
            Dim dt As New DataTable : dt.Load(objRD) : GetDataTable = dt
            Conn.Close()
        Catch ex As Exception
            WriteErrorLog("clsConnection", "GetDataTable Function", ex.Message)
            Conn.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clears INSTANCE first, so a PRODUCT_NAME outside the three recognised values leaves INSTANCE
    ''' empty and sets no database settings.
    ''' </summary>
    Sub getInstanceName()
        Try
            INSTANCE = ""
            If PRODUCT_NAME = "RPOS7" Then
                Dim LregKey As RegistryKey = Nothing
                ' Reads a per-user registry key. If the key is absent, INSTANCE stays empty, but
                ' the settings that follow are still assigned in this branch.
                LregKey = Registry.CurrentUser.OpenSubKey("Software\AlreLinRPOS7", True)
                If Not LregKey Is Nothing Then
                    INSTANCE = LregKey.GetValue("ServerName")
                End If

                dteFormat = "yyyy-MM-dd"
                TracDBName = "RPOS7TracDB"
                AuditDBName = "MedAudDBRPOS7"
                Pwd = "<db-password>"
                PRODUCTCODE = 5

                LregKey = Nothing

                ' When another key's decrypted product value equals client (case ignored),
                ' INSTANCE is replaced by the decrypted ServerPath, so that install connects to
                ' the server named there.
                LregKey = Registry.CurrentUser.OpenSubKey("Software\immaculate7", True)
                If Not LregKey Is Nothing Then
                    If amtINwords.fndecript(LregKey.GetValue("product"), "<decrypt-key>").ToString.ToLower = "client" Then
                        LregKey = Nothing
                        LregKey = Registry.CurrentUser.OpenSubKey("Software\harmonious7", True)
                        If Not LregKey Is Nothing Then
                            INSTANCE = (amtINwords.fndecript(LregKey.GetValue("ServerPath"), "<decrypt-key>"))
                        End If

                    End If
                End If


            ElseIf PRODUCT_NAME = "RPOS6" Then
                dteFormat = "yyyy-MM-dd"
                Dim LregKey As RegistryKey
                ' In this branch the instance, tracking database, password and product code are
                ' set only when the key exists.
                LregKey = Registry.CurrentUser.OpenSubKey("Software\AlreLin_RPOS6", True)
                If Not LregKey Is Nothing Then
                    INSTANCE = LregKey.GetValue("DataSourceConnectInstanceName")
                    TracDBName = "RPOSTracDB"
                    Pwd = "<db-password>"
                    PRODUCTCODE = 3
                End If
            ElseIf PRODUCT_NAME = "DE" Then
                dteFormat = "yyyy-MM-dd"
                Dim LregKey As RegistryKey
                LregKey = Registry.CurrentUser.OpenSubKey("Software\AlreLin5DE", True)
                If Not LregKey Is Nothing Then
                    INSTANCE = LregKey.GetValue("ServerName")
                    TracDBName = "DETracDB"
                    Pwd = "<db-password>"
                    PRODUCTCODE = 1
                    ' Takes the 8th character of dbname, counting from 1, as the company number.
                    ' For example, a dbname whose 8th character is 2 gives 2. A dbname shorter
                    ' than 8 characters fails the Integer conversion and reaches the error
                    ' handler.
                    DECompany = Mid(CoMMonVariable.dbname, 8, 1)
                End If

                LregKey = Nothing
                LregKey = Registry.CurrentUser.OpenSubKey("Software\Syclier", True)
                If Not LregKey Is Nothing Then
                    If amtINwords.fndecript(LregKey.GetValue("product"), "<decrypt-key>").ToString.ToLower = "client" Then
                        LregKey = Nothing
                        LregKey = Registry.CurrentUser.OpenSubKey("Software\Rasthasvr", True)
                        If Not LregKey Is Nothing Then
                            INSTANCE = (amtINwords.fndecript(LregKey.GetValue("ServerPath"), "<decrypt-key>"))
                        End If
                    End If
                End If
            End If

            If Migration_sts Then

                Dim regKey2 As RegistryKey

                regKey2 = Registry.CurrentUser.OpenSubKey("software\Shibboleth", True)
                If Not regKey2 Is Nothing Then
                    Alert_INSTANCE = CStr(regKey2.GetValue("DBPath"))

                    ' An empty strname forces the local default instance, whatever the registry
                    ' holds.
                    If strname = "" Then
                        Alert_INSTANCE = "."

                    ElseIf UCase(Alert_INSTANCE) = ".\GFT" Then
                        Alert_INSTANCE = "(LOCAL)\GFT"
                    ElseIf UCase(Alert_INSTANCE) = "LOCALHOST\GFT" Then
                        Alert_INSTANCE = "(LOCAL)\GFT"
                    ElseIf UCase(Alert_INSTANCE) = "." Then
                        Alert_INSTANCE = "(LOCAL)"
                    ElseIf UCase(Alert_INSTANCE) = "LOCALHOST" Then
                        Alert_INSTANCE = "(LOCAL)"
                    ElseIf UCase(Alert_INSTANCE) = "(LOCAL)\GFT" Then
                        Alert_INSTANCE = "(LOCAL)\GFT"
                    ElseIf UCase(Alert_INSTANCE) = "(LOCAL)" Then
                        Alert_INSTANCE = "(LOCAL)"
                    Else
                        Alert_INSTANCE = UCase(Alert_INSTANCE)
                    End If
                End If
            End If
        Catch ex As Exception
            Call ErrorHandler.WriteErrorLog("ModCoMMon", "ShellandWait", ex.Message)
        End Try
    End Sub

    Sub disconnection()
        ' Clearing all pools releases pooled physical connections. After this, SQLCONN is Nothing,
        ' so DBConnection must run again before any helper that defaults to it is used.
        ' TRAN_SQLCONN and Alert_SQLCONN are not touched here.
        SqlClient.SqlConnection.ClearAllPools()
        If Not SQLCONN Is Nothing Then
            If SQLCONN.State = ConnectionState.Open Then
                SQLCONN.Close()
            End If
            SQLCONN = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Starts the executable with a hidden window when the file exists and returns at once. A
    ''' missing file is skipped without notice, and a failure to start is rethrown to the caller.
    ''' </summary>
    Function ShellAndWait(ByVal ExeFullPath As String, Optional ByVal TimeOutValue As Long = 0) As Boolean

        Try
            If File.Exists(ExeFullPath) Then
                Dim shell As New ProcessStartInfo(ExeFullPath)
                shell.WindowStyle = ProcessWindowStyle.Hidden
                Process.Start(shell)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Joins the first column of every row, with a comma after each value. For example, rows 5 and
    ''' 9 give "5,9,", and an empty result gives an empty string.
    ''' </summary>
    Function QryArrValues(ByVal Qry As String, ByVal Conn As SqlConnection) As String
        Dim strcodes As String = ""
        Dim dtab As DataTable = GetDataTable(Qry, Conn)
        For i As Integer = 0 To dtab.Rows.Count - 1
            strcodes = strcodes & Convert.ToString(dtab.Rows(i)(0)) & ","
        Next
        Return strcodes
    End Function

End Class
