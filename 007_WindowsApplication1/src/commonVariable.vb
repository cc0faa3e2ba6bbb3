' Holds the application-wide state that clsProcess and other code share: cached status tables,
' database connections, service credentials, feature flags, a reusable XML document and the alert
' control. setDBName derives the three database names from PRODUCT_NAME, so it must run before
' code that uses them.
Imports System.Net
Imports System.Xml
Imports Infragistics.Win.Misc

Module CommonVariable
    Public BaseProductExeName As String
    Public DT_GetValues As New DataTable
    Public DT_GetSMSActiveSts As New DataTable
    Public DT_GetEMAILActiveSts As New DataTable

    Public TMPROW() As DataRow

    Public RunMode As String
    Public checkmode As String
    Public mailid As String
    ''' <summary>
    ''' Starts True and is reset from each SMS service reply.
    ''' </summary>
    Public IsserverActive As Boolean = True
    Public Md5Obj As New MD5
    Public OrdNo As String
    Public shopname As String
    Public PassCode As String
    Public CustId As Integer
    Public identity As String
    Public eidentity As String
    Public ResXML As String
    Public fetchDBName As String
    Public runfrm As RunTimeFrm
    Public AccountsDLL
    Public cmdlinearg() As String
    Public alertsxmlstr As String

    Public SQLCONN As classConnection
    Public TRAN_SQLCONN As classConnection
    Public Alert_SQLCONN As classConnection
    Public SQLCMD As SqlClient.SqlCommand
    Public Alert_INSTANCE As String
    Public PRODUCT_NAME As String
    Public PRODUCTCODE As String
    Public dbname As String
    Public TracDBName As String
    Public AuditDBName As String

    Public STR_MYAPP_PATH As String
    Public StartTime As DateTime
    Public TAserverPath As String
    Public StorePath As String
    Public OrderNo As String
    Public WithEvents Alerter As New UltraDesktopAlert
    Public uploadlimit As Integer = 100
    Public Migration_sts As Boolean
    Public SG_username As String
    Public SG_pwd As String
    ''' <summary>
    ''' The host name is captured once, when the module is initialised, and stored with the service
    ''' registration.
    ''' </summary>
    Public SG_sytemName As String = Dns.GetHostName
    Public AppTitle As String = "EvveVo Alert Client"
    ''' <summary>
    ''' Used as flags, where any nonzero value means enabled.
    ''' </summary>
    Public ISEmailEnabled As Integer
    Public ISSMSEnabled As Integer
    Public Emailcontent As String
    Public Signature As String
    Public PalertId As Integer
    ''' <summary>
    ''' Shared instance whose getXMLValue is used while parsing SMS replies.
    ''' </summary>
    Public clsprs As New clsProcess
    Public TmpACCNAME
    Public TmpSMTPSER
    Public TmpPOP3SER
    Public TmpDOMAIN
    Public TmpUserName
    Public TmpPASSWD
    Public TmpMAILADDR
    Public tmpSMTPPORT
    Public TmpSMTPSSL
    Public tmpPOP3PORT
    Public tmpPOP3SSL
    ''' <summary>
    ''' Shared by all callers: each LoadXml replaces the previous content, and external resolution
    ''' is disabled.
    ''' </summary>
    Public cmn_xd As New XmlDocument With {.XmlResolver = Nothing}
    Public cmn_nodlst As XmlNodeList
    Public cmn_nod As XmlNode
    ''' <summary>
    ''' Defaults to True, so StoreServiceUserID updates the second database unless this flag is
    ''' cleared.
    ''' </summary>
    Public IsDETracPresent As Boolean = True

    ''' <summary>
    ''' A PRODUCT_NAME matching none of the three cases leaves all three names unchanged, which is
    ''' Nothing if they were never set.
    ''' </summary>
    Public Sub setDBName()

        If PRODUCT_NAME = "RPOS7" Then
            dbname = "RPOS7"
            TracDBName = "RPOS7TracDB"
            AuditDBName = "MedAudDBRPOS7"

        ElseIf PRODUCT_NAME = "RPOS6" Then
            dbname = "Medishopdb"
            TracDBName = "RPOSTracDB"
            AuditDBName = "rposauditdb"
        ElseIf PRODUCT_NAME = "DE" Then
            dbname = "AlreLin"
            TracDBName = "DETracDB"
            AuditDBName = "MedAudDBDE"
        End If
    End Sub
End Module
