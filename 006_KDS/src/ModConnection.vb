' Holds the program's shared database connections, business date and client flag, and checks
' add-on licenses against that database. ConnectionStr must run first, because CheckLicense and
' NoOfClient query through Con. CheckLicense reads the license rows and decrypts each stored field
' through getBlowFishValue. It then compares the decrypted client limit with the session count
' from NoOfClient.
Imports System.Net

Module ModConnection
    Public Con As classConnection
    Public ConTemp As classConnection
    Public BusinessDate As Date
    Public Isclient As Boolean
    ''' <summary>
    ''' The date comes back through the stored procedure's output parameter. On any failure a
    ''' message box appears and the function returns the default Date value.
    ''' </summary>
    Function GetSqlDate() As Date
        Try
            Dim sqlcmd As SqlClient.SqlCommand
            Using sqlconn As New SqlClient.SqlConnection(common_connection.getConnectionString("medishopdb", "VB.NET"))
                sqlconn.Open()
                sqlcmd = New SqlClient.SqlCommand("usp_GetStoreDate", sqlconn)
                sqlcmd.CommandType = CommandType.StoredProcedure
                sqlcmd.Parameters.Add("@GetDate", SqlDbType.DateTime)
                sqlcmd.Parameters("@GetDate").Direction = ParameterDirection.Output
                sqlcmd.ExecuteNonQuery()
                ' Only the date part of the store's date is kept, and the connection is closed
                ' once the value has been read, or when a step fails.
                GetSqlDate = CDate(sqlcmd.Parameters("@GetDate").Value.ToString).Date
                sqlconn.Close()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The license object is created late-bound from a ProgID built from the compile type. "E"
    ''' encrypts, "D" decrypts, and any other code leaves the result Nothing.
    ''' </summary>
    Public Function getBlowFishValue(ByVal encType As String, ByVal encStr As String) As String
        Dim ObjLicence As Object, strfunctiontopath As String
        strfunctiontopath = "Ray_Subscrib" & objAP.pAPP_CompileType
        ObjLicence = CreateObject((strfunctiontopath & ".clsLicence"), "")
        If encType = "E" Then
            getBlowFishValue = CStr(ObjLicence.EncryptStrToBlowFish(encStr))
        ElseIf encType = "D" Then
            getBlowFishValue = CStr(ObjLicence.DecryptBlowFishToString(encStr))
        End If
        ObjLicence = Nothing
    End Function
    Public Function CheckLicense(ByVal AddonId As Long) As Boolean
        ' The result starts True, and any failing row sets it False. The loop does not stop early,
        ' so several messages can appear.
        CheckLicense = True
        Dim Tbl As DataTable
        Tbl = Con.GetDataTable("select addon_lic_type,addon_exp_date,addon_ncl from med_addon_lic_mast where addon_prod_code = " & AddonId & " and addon_status = 'YES' ", Nothing)
        If Tbl.Rows.Count = 0 Then
            MsgBox("Buy Addon License to avail this feature.")
            CheckLicense = False
        Else
            For Each ro As DataRow In Tbl.Rows
                ' The comparison uses today's date against the decrypted expiry date, so the
                ' license stays valid through its expiry day itself.
                If Date.Today > CDate(getBlowFishValue("D", ro.Field(Of String)("addon_exp_date"))) Then
                    If UCase(getBlowFishValue("D", ro.Field(Of String)("addon_lic_type"))) = "TRIAL" Then
                        MsgBox("Trial period expired. Buy Addon License and try again.")
                    Else
                        MsgBox("License period expired.Renew Addon License and try again.")
                    End If
                    CheckLicense = False
                ElseIf NoOfClient() > Val(getBlowFishValue("D", ro.Field(Of String)("addon_ncl"))) Then
                    MsgBox("You are authorized to use only " & Val(getBlowFishValue("D", ro.Field(Of String)("addon_ncl"))) & " license", MsgBoxStyle.Exclamation, "Limit Exceeded")
                    CheckLicense = False
                End If
            Next
        End If
    End Function
    Public Function NoOfClient() As Integer
        Dim clientName As String
        clientName = Dns.GetHostName()
        ' This counts every session on the Medishopdb database whose lowercased program name
        ' equals the product name.
        NoOfClient = Val(Con.GetValueFromTbl("select  count(*) from master.dbo.sysprocesses as a  where a.dbid =DB_ID('Medishopdb') and lower(a.program_name) = '" & Application.ProductName & "' ", True, Nothing, 30))
    End Function
    Public Sub ConnectionStr()
        Con = New classConnection("medishopdb", False, Application.ProductName)
        ' ConTemp is created only for clients, under the "KDS-Offline" program name.
        If Isclient Then
            ConTemp = New classConnection("medishopdb", Isclient, "KDS-Offline")
        End If
    End Sub
End Module
