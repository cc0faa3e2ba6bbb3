''' <summary>
''' Holds the state shared across the application as public module fields: the SQL connections and
''' command that classConnection sets up, the server instance, database names and credentials that
''' getInstanceName fills in, and the report settings, shop details, date range and working tables
''' used elsewhere. Nothing here initialises the connections, so DBConnection must run before any
''' query uses SQLCONN.
''' </summary>
Module CoMMonVariable
    Public cmdlinearg() As String
    Public alertsxmlstr As String
    Public SQLCONN As SqlClient.SqlConnection : Public TRAN_SQLCONN As SqlClient.SqlConnection : Public Alert_SQLCONN As SqlClient.SqlConnection
    Public SQLCMD As SqlClient.SqlCommand : Public AccountsDLL As Object
    ''' <summary>
    ''' sDefPath is derived once when the module initialises. For example, an executable directory
    ''' of C:\App gives C:\App\Monthly_vat.
    ''' </summary>
    Public apppath As String = My.Application.Info.DirectoryPath() : Public sDefPath As String = apppath & "\Monthly_vat" : Public Cnobj As New classConnection
    Public INSTANCE As String : Public Alert_INSTANCE As String
    Public PRODUCT_NAME As String : Public PRODUCTCODE As String : Public dbname As String
    Public TracDBName As String : Public AuditDBName As String : Public Pwd As String : Public DateFormat_Before_Load As String
    Public STR_MYAPP_PATH As String : Public Formaname As String : Public sDateSpliter As String = "'" : Public sState As String
    Public CustId As Integer : Public StartTime As Date : Public TAserverPath As String : Public OrderNo As String
    Public Migration_sts As Boolean
    Public StrState As String = "" : Public StName As String
    Public strname As String : Public DECompany As Integer
    Public iPurRetAdjDate As Integer = 0
    Public iHideReturn As Integer = 0 : Public iCenServ As Integer = 0 : Public iHideCancel As Integer = 0
    Public iPurRepGenOn As Integer = 0 : Public iSalWOCT As Integer = 0 : Public iglbCompCode As Integer = 1
    ''vat
    Public strVATTIN, strshopname, strshopaddr1, strshopaddr2, strshopaddr3 As String, strshoptel, strshopPin, strshopEmail, strShopFAX As String
    ''' <summary>
    ''' In a VB.NET declaration list, every name takes the following As type, so all four fields are
    ''' String and both date fields below are DateTime.
    ''' </summary>
    Public sMonth, TaxPeriod, TypeofReturn, sCarryFwd As String
    Public dtFrom, dtTo As DateTime
    Public uploadlimit As Integer = 100
    Public defExportType As String = "O"
    Public ISExcelInsatlled As Boolean
    Public isOpenOfficeInstalled As Boolean
    Public DT_vat_value As DataTable
    Public TMPROW() As DataRow
    Public is_consolidated As Boolean
    Public dteFormat As String
End Module
