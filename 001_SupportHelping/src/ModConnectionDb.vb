Imports ADODB
''' <summary>
''' Shared database connections and small query helpers used across the program. Callers pass raw
''' SQL strings, and each helper falls back to the shared Con connection when no connection is
''' given. GetValueFromTbl returns one scalar value. ExecuteQry runs a statement and reports success
''' or failure. GetInstanceName reads the configured server name into shared fields and falls back
''' to "localhost".
''' </summary>
Public Module ModConnectionDb
    Public DataSourceName, DSServer, DSInstance As String
    Public DbConnectInstance As String
    Public Con As New classConnection("medishopdb")
    Public ConAudit As New classConnection("rposauditdb")
    Public ConAcct As New classConnection("")
    Public cmd As SqlClient.SqlCommand

    Public Function GetValueFromTbl(ByVal SQLStr As String, Optional ByVal conCurrent As Connection = Nothing) As Object
        Try
            Dim rs As New Recordset
            GetValueFromTbl = Nothing

            If conCurrent IsNot Nothing Then
                rs.Open(SQLStr, conCurrent)
            Else
                rs.Open(SQLStr, Con)
            End If

            ' BOF is true on an empty result, so no rows leaves Nothing; only the first column of
            ' the first row is returned.
            If Not rs.BOF Then GetValueFromTbl = rs.Fields(0).Value

            rs = Nothing
            Exit Function
        Catch Ex As Exception
            ErrorHandler.WriteErrorLog("ModConnectionDb", "GetvalueFromTbl ", Ex.Message, "", False)
            ' A failure also returns Nothing, so callers cannot tell an error apart from an empty
            ' result.
            GetValueFromTbl = Nothing
            Exit Function
        End Try

    End Function

    Public Function GetInstanceName() As String
        Try
            DSServer = common_connection.getLocalData("datasourcename", "LOCAL")
            DSInstance = DSServer
            ' One setting fills three shared fields.
            DbConnectInstance = DSServer
            If DbConnectInstance <> "" Then
                GetInstanceName = DbConnectInstance
            Else
                GetInstanceName = "localhost"
            End If
        Catch Ex As Exception
            MsgBox(Ex.Message)
            GetInstanceName = "localhost"
        End Try
    End Function

    Public Function ExecuteQry(ByVal strQry As String, Optional ByVal Conn As classConnection = Nothing) As Boolean
        Try
            ' Passing no connection runs the statement against Con.
            If Conn Is Nothing Then Conn = Con
            Conn.ExecuteQryUHE(strQry, True)
            ExecuteQry = True
        Catch ex As Exception
            ' The function's result is never set on this path, so it returns False after the
            ' message box.
            MsgBox(ex.Message)
        End Try
    End Function

End Module
