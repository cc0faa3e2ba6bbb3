''' <summary>
''' The suite's connection to one database (catalog) of the product's SQL Server. The server, the sa
''' password and the product come from common_connection (initializeConnectionObject); the
''' SqlConnection is built and opened on first use, never in the constructor.
''' </summary>
Public Class classConnection
    Private ReadOnly strDB As String
    Private ReadOnly blnClient As Boolean
    Private ReadOnly strApp As String
    Private sqlCon As SqlClient.SqlConnection

    ''' <param name="dbName">The catalog; "" keeps the login's default database.</param>
    ''' <param name="isClient">True on a client for the client's own server instead of the main one.</param>
    ''' <param name="appName">Application Name of the connection (what sysprocesses.program_name shows).</param>
    Public Sub New(ByVal dbName As String, Optional ByVal isClient As Boolean = False, Optional ByVal appName As String = "")
        strDB = dbName
        blnClient = isClient
        strApp = appName
    End Sub

    ''' <summary>The database (catalog) this connection works on.</summary>
    Public ReadOnly Property DB As String
        Get
            Return strDB
        End Get
    End Property

    ''' <summary>The SqlClient connection string, built from common_connection's current settings.</summary>
    Public ReadOnly Property ConnectionString As String
        Get
            Return common_connection.getConnectionString(strDB, strApp, blnClient)
        End Get
    End Property

    Private Function OpenConnection(ByVal tran As SqlClient.SqlTransaction) As SqlClient.SqlConnection
        If tran IsNot Nothing Then Return tran.Connection
        If sqlCon Is Nothing Then sqlCon = New SqlClient.SqlConnection(ConnectionString)
        If sqlCon.State = ConnectionState.Broken Then sqlCon.Close()
        If sqlCon.State = ConnectionState.Closed Then
            sqlCon.ConnectionString = ConnectionString
            sqlCon.Open()
        End If
        Return sqlCon
    End Function

    Private Function NewCommand(ByVal sql As String, ByVal tran As SqlClient.SqlTransaction, ByVal timeoutSec As Integer) As SqlClient.SqlCommand
        Dim cmd As New SqlClient.SqlCommand(sql, OpenConnection(tran), tran)
        cmd.CommandTimeout = timeoutSec
        Return cmd
    End Function

    ''' <summary>The first column of the first row; Nothing when there is no row or on an error (logged).</summary>
    Public Function GetValueFromTbl(ByVal sql As String, Optional ByVal closeCon As Boolean = True, Optional ByVal tran As SqlClient.SqlTransaction = Nothing, Optional ByVal timeoutSec As Integer = 30) As Object
        Try
            Using cmd = NewCommand(sql, tran, timeoutSec)
                Return cmd.ExecuteScalar()
            End Using
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "classConnection", "GetValueFromTbl", False)
            Return Nothing
        Finally
            If closeCon AndAlso tran Is Nothing Then closeConnection()
        End Try
    End Function

    ''' <summary>The rows of a query in a table of their own; Nothing on an error (logged).</summary>
    Public Function GetDataTable(ByVal sql As String, Optional ByVal tran As SqlClient.SqlTransaction = Nothing) As DataTable
        Try
            Dim tbl As New DataTable
            Using cmd = NewCommand(sql, tran, 30)
                Using rd = cmd.ExecuteReader()
                    tbl.Load(rd)
                End Using
            End Using
            Return tbl
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "classConnection", "GetDataTable", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>Runs a statement; an error is logged and False returned.</summary>
    Public Function ExecuteQry(ByVal sql As String, Optional ByVal closeCon As Boolean = True, Optional ByVal tran As SqlClient.SqlTransaction = Nothing, Optional ByVal timeoutSec As Integer = 30) As Boolean
        Try
            ExecuteQryUHE(sql, closeCon, tran, timeoutSec)
            Return True
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "classConnection", "ExecuteQry", False)
            Return False
        End Try
    End Function

    ''' <summary>Runs a statement; an error reaches the caller (UHE: unhandled exception).</summary>
    Public Sub ExecuteQryUHE(ByVal sql As String, Optional ByVal closeCon As Boolean = True, Optional ByVal tran As SqlClient.SqlTransaction = Nothing, Optional ByVal timeoutSec As Integer = 30)
        Try
            Using cmd = NewCommand(sql, tran, timeoutSec)
                cmd.ExecuteNonQuery()
            End Using
        Finally
            If closeCon AndAlso tran Is Nothing Then closeConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Runs a stored procedure. inParams holds items with Key (parameter name), Value and Type
    ''' (SqlDbType); each key of outParams is an output parameter whose value is written back.
    ''' An error reaches the caller.
    ''' </summary>
    Public Sub ExecuteStoredProcedure(ByVal procName As String, ByVal inParams As IEnumerable, ByVal outParams As Dictionary(Of String, String), ByVal timeoutSec As Integer, ByVal closeCon As Boolean)
        Try
            Using cmd = NewCommand(procName, Nothing, timeoutSec)
                cmd.CommandType = CommandType.StoredProcedure
                If inParams IsNot Nothing Then
                    For Each p As Object In inParams
                        cmd.Parameters.Add(CStr(p.Key), CType(p.Type, SqlDbType)).Value = If(p.Value, DBNull.Value)
                    Next
                End If
                If outParams IsNot Nothing Then
                    For Each k In outParams.Keys
                        cmd.Parameters.Add(k, SqlDbType.VarChar, 4000).Direction = ParameterDirection.Output
                    Next
                End If
                cmd.ExecuteNonQuery()
                If outParams IsNot Nothing Then
                    For Each k In New List(Of String)(outParams.Keys)
                        outParams(k) = cmd.Parameters(k).Value.ToString()
                    Next
                End If
            End Using
        Finally
            If closeCon Then closeConnection()
        End Try
    End Sub

    Public Sub closeConnection()
        If sqlCon IsNot Nothing AndAlso sqlCon.State <> ConnectionState.Closed Then sqlCon.Close()
    End Sub
End Class
