' Sets up the main form of the VAT generator: it reads the product name, database name and
' consolidation flag from the command line, connects to the database, and finds the current state
' from the newest VAT_FORMS row (or asks for it in the settings dialog). It then loads the shop
' details into shared variables, rebuilds the VAT_VALUES work table, and fills the month combo and
' the grid of form templates for that state. It also checks which spreadsheet program is available
' to set the default export type, and exits if neither is present. Later button handlers rely on
' the shared values set here, such as sState, dtFrom and dtTo.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Xml
Imports VATGenerator.CoMMonVariable
Imports VATGenerator.Functions
Imports Microsoft.Win32

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Dim obj As New Functions
    ''' <summary>
    ''' Maps each month combo entry to its month number, with "Custom Date" as 0.
    ''' </summary>
    Dim dictionary As Dictionary(Of String, Int32) = New Dictionary(Of String, Int32)()
    Dim cmn_xd As New XmlDocument
    ''' <summary>
    ''' Backs the forms grid, and is replaced with a new table each time LoadState runs.
    ''' </summary>
    Dim DtForm As New DataTable

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        cmdlinearg = System.Environment.GetCommandLineArgs()
        ' Only a launch with exactly three arguments after the program path sets these globals;
        ' any other count leaves them at their previous values.
        If cmdlinearg.Length = 4 Then
            PRODUCT_NAME = cmdlinearg(1)
            dbname = cmdlinearg(2)
            is_consolidated = cmdlinearg(3)
        End If
    End Sub

    Function ConvertToUrl(ByVal strFile As Object) As String
        Try
            strFile = Replace(strFile, "\", "/")
            strFile = Replace(strFile, ":", "|")
            strFile = Replace(strFile, " ", "%20")
            strFile = "file:///" + strFile
            Return strFile
        Catch Ex As Exception
            ErrorHandler.WriteErrorLog("Function method", "convertToURL", Ex.Message, True)
        End Try
    End Function

    Sub defMain()
        ' Drops VAT_VALUES if it exists in the database named by dbname, then recreates it empty,
        ' so each run starts with no rows left over. Any "]" in the name is doubled so it stays
        ' inside the brackets, for example "a]b" becomes "[a]]b]".
        Cnobj.ExecuteQry("IF EXISTS(SELECT name FROM [" & Replace(dbname, "]", "]]") & "]..sysobjects" _
         & " WHERE name = 'VAT_VALUES' AND xtype='U') " _
         & vbTab & "DROP table VAT_VALUES", Nothing, True)

        Cnobj.ExecuteQry(" create table VAT_VALUES (VV_TAX_PERC FLOAT,VV_TRANSAMT FLOAT,VV_TAXAMT FLOAT,VV_TAG VARCHAR(10),VV_DISCAMT FLOAT,VV_INCTAXAMT FLOAT,VV_CSTAMT FLOAT,VV_CSTTAXAMT FLOAT,VV_WOAMT FLOAT,VV_WOTAXAMT FLOAT,VV_Suramt FLOAT,vv_mrpval FLOAT,vv_mrptax FLOAT)", Nothing, True)
    End Sub

    Function LoadMonthCombo()
        Try
            ' Dictionary.Add throws on a duplicate key, so both lists are cleared first to make
            ' repeated calls work.
            dictionary.Clear()
            dictionary.Add("Custom Date", 0)
            dictionary.Add("JANUARY", 1)
            dictionary.Add("FEBRUARY", 2)
            dictionary.Add("MARCH", 3)
            dictionary.Add("APRIL", 4)
            dictionary.Add("MAY", 5)
            dictionary.Add("JUNE", 6)
            dictionary.Add("JULY", 7)
            dictionary.Add("AUGUST", 8)
            dictionary.Add("SEPTEMBER", 9)
            dictionary.Add("OCTOBER", 10)
            dictionary.Add("NOVEMBER", 11)
            dictionary.Add("DECEMBER", 12)
            ' The items are added in the same order as the dictionary values, so SelectedIndex
            ' equals the month number and index 0 is "Custom Date".
            cmbMonth.Items.Clear()
            cmbMonth.Items.Add("Custom Date")
            cmbMonth.Items.Add("JANUARY")
            cmbMonth.Items.Add("FEBRUARY")
            cmbMonth.Items.Add("MARCH")
            cmbMonth.Items.Add("APRIL")
            cmbMonth.Items.Add("MAY")
            cmbMonth.Items.Add("JUNE")
            cmbMonth.Items.Add("JULY")
            cmbMonth.Items.Add("AUGUST")
            cmbMonth.Items.Add("SEPTEMBER")
            cmbMonth.Items.Add("OCTOBER")
            cmbMonth.Items.Add("NOVEMBER")
            cmbMonth.Items.Add("DECEMBER")
            cmbMonth.SelectedIndex = 0
        Catch Ex As Exception
            ErrorHandler.WriteErrorLog("Function method", "LoadMonthCombo", Ex.Message, True)
        End Try
    End Function

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The connection has to be open before the queries below, and sState has to be set before
        ' LoadState, because LoadState uses it to choose the forms folder.
        CoMMonVariable.Cnobj.DBConnection()
        cmdExport.Enabled = True
        Dim dtLastForm As New DataTable
        dtLastForm = CoMMonVariable.Cnobj.GetDataTable("SELECT TOP 1 VF_FORM_NAME FROM VAT_FORMS ORDER BY VF_AUTOID DESC ", Nothing)

        If dtLastForm.Rows.Count <> 0 Then
            sState = dtLastForm.Rows(0).Item("VF_FORM_NAME")
        Else

            VatSettings.ShowDialog()
        End If
        LoadState()
        obj.set_Locale()


        Dim dtMed As DataTable
        Dim dbINC As Integer
        ' The loops copy every row into the same shared variables, so when a query returns several
        ' rows, the last row read is the one kept.
        If CoMMonVariable.PRODUCTCODE = 1 Then
            ' The company code is "C" followed by DECompany, so company 7 is looked up as 'C7'.
            dtMed = CoMMonVariable.Cnobj.GetDataTable("SELECT * From COMPANYMAST where cmpcode = 'C" & CoMMonVariable.DECompany & "'", CoMMonVariable.SQLCONN)
            For dbINC = 0 To dtMed.Rows.Count - 1
                CoMMonVariable.strVATTIN = dtMed.Rows(dbINC).Item("GIRNO")
                CoMMonVariable.strshopname = dtMed.Rows(dbINC).Item("cname")
                CoMMonVariable.strshopaddr1 = dtMed.Rows(dbINC).Item("STREET")
                CoMMonVariable.strshopaddr2 = dtMed.Rows(dbINC).Item("Address")
                CoMMonVariable.strshopaddr3 = dtMed.Rows(dbINC).Item("Place")
                CoMMonVariable.strshoptel = dtMed.Rows(dbINC).Item("PHONE")
            Next
        Else
            ' The isnull wrappers turn NULL columns into empty strings, so assigning them to the
            ' shared string variables does not fail on DBNull.
            dtMed = CoMMonVariable.Cnobj.GetDataTable("SELECT MSM_SHOP_NAME,isnull(msm_shop_addr1,'') msm_shop_addr1 ," & _
                 "isnull(msm_shop_addr2,'') msm_shop_addr2 , isnull(msm_shop_addr3,'') msm_shop_addr3 , " & _
                 "isnull(msm_shop_tel,'') msm_shop_tel,isnull(MSM_SHOP_FAX_NO,'') MSM_SHOP_FAX_NO,isnull(MSM_VAT_TIN,'') MSM_VAT_TIN " & _
                 "From med_shop_mast order by tsid ", CoMMonVariable.SQLCONN)

            For dbINC = 0 To dtMed.Rows.Count - 1
                ' The stored shop name goes through amtINwords.fndecript with a fixed key, and
                ' then each "&" is replaced with "-".
                CoMMonVariable.strshopname = Replace(amtINwords.fndecript(dtMed.Rows(dbINC).Item("MSM_SHOP_NAME"), "LAMBENT"), "&", "-")
                CoMMonVariable.strshopaddr1 = dtMed.Rows(dbINC).Item("msm_shop_addr1")
                CoMMonVariable.strshopaddr2 = dtMed.Rows(dbINC).Item("msm_shop_addr2")
                CoMMonVariable.strshopaddr3 = dtMed.Rows(dbINC).Item("msm_shop_addr3")
                CoMMonVariable.strshoptel = dtMed.Rows(dbINC).Item("msm_shop_tel")
                CoMMonVariable.strShopFAX = dtMed.Rows(dbINC).Item("MSM_SHOP_FAX_NO")
                CoMMonVariable.strVATTIN = dtMed.Rows(dbINC).Item("MSM_VAT_TIN")
            Next
        End If

        toolTip.SetToolTip(picVat, "Shortcut for VAT forms expoler")
        toolTip.SetToolTip(picWebSite, "click here to visit " & sState & " government web site")
        toolTip.SetToolTip(cmdVatSettings, "Configure Country and State details")

        toolTip.SetToolTip(DtGrid, "Double click Header columns to select all forms")

        ' The Excel check runs second, so when both programs are present the default export type
        ' ends up as "E".
        CoMMonVariable.isOpenOfficeInstalled = IsOOinstalled()
        If CoMMonVariable.isOpenOfficeInstalled = True Then
            CoMMonVariable.defExportType = "O"

        End If
        CoMMonVariable.ISExcelInsatlled = isInstalled()
        If CoMMonVariable.ISExcelInsatlled = True Then
            CoMMonVariable.defExportType = "E"

        End If
        defMain()
        LoadMonthCombo()
        LoadTax()
        ' Without either program the user is shown a download link, the page is opened, and End
        ' stops the application immediately.
        If CoMMonVariable.ISExcelInsatlled = False And CoMMonVariable.isOpenOfficeInstalled = False Then
            MsgBox("To create VAT forms you have to install either Microsoft EXCEL or Open Office.CALC software!" & vbCrLf & _
                      "Please download Openoffice.CALC FREE software from below link." & vbCrLf & _
                      "http://openoffice.mirrorbrain.org/files/stable/3.3.0/OOo_3.3.0_Win_x86_install-wJRE_en-US.exe", MsgBoxStyle.Information)
            Process.Start("http://openoffice.mirrorbrain.org/files/stable/3.3.0/OOo_3.3.0_Win_x86_install-wJRE_en-US.exe")
            End
        End If
        If is_consolidated Then
            CmdConsolidate.Visible = True
        Else
            CmdConsolidate.Visible = False
        End If


    End Sub
    Private Sub LoadTax()
        Dim dttax As New DataTable
        Try
            ' This runs only for product codes 5 and 3, and rebuilds vat_register with one row for
            ' each distinct rate in med_tax_mast.
            If PRODUCTCODE = 5 Or PRODUCTCODE = 3 Then
                dttax = Cnobj.GetDataTable("Delete from vat_register", Nothing)
                dttax = Cnobj.GetDataTable("insert into vat_register (taxperc) select distinct mtm_tngst_rate from med_tax_mast", Nothing)
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog("frmMain", "LoadTax", ex.Message, True)
        End Try
    End Sub
    ''Function to check whether Excel is installed and working fine!
    Function isInstalled()

        Dim exc As String = "Excel.Application"
        Dim tmpTree As RegistryKey
        Dim tmpKey As RegistryKey
        ' A subkey named Excel.Application under HKEY_CLASSES_ROOT means the class is registered;
        ' the opened key is closed before True is returned.
        tmpTree = Registry.ClassesRoot
        tmpKey = tmpTree.OpenSubKey(exc)
        If tmpKey Is Nothing Then
            'Excel is not installed or registerd properly

            Return False
        Else
            'Excel is installed properly
            tmpKey.Close()
            Return True
        End If
    End Function

    Function IsOOinstalled() As Boolean

        Dim objServiceManager As Object
        Try
            ' CreateObject throws when the ProgID cannot be created, so an exception is taken as
            ' "not installed".
            objServiceManager = CreateObject("com.sun.star.ServiceManager")
            IsOOinstalled = True
        Catch
            IsOOinstalled = False
        End Try
        objServiceManager = Nothing
    End Function
    Sub LoadState()
        DtForm = New DataTable
        Dim INC% 'STATE RECORDS COUNT VARIABLE
        Dim dirinfo As System.IO.DirectoryInfo 'PATH OF THE STATE FOLDER INSTANCE
        Dim files As System.IO.FileInfo 'FILE INSTANCE OF THE STATE FOLDER
        Dim Filearr() As System.IO.FileInfo ' FILE ARRAY OF THE STATE FOLDER
        Try

            DtForm.Columns.Add("Select")
            DtForm.Columns.Add("FormName")
            DtForm.Columns.Add("Type")

            ' Lists the *.INI templates in Forms\<sState> under the application folder; each one
            ' gives a grid row with its name changed to .xls.
            dirinfo = New System.IO.DirectoryInfo(My.Application.Info.DirectoryPath & "\Forms\" & sState) ' CREATION OF SPECFIC STATE FOLDER
            Filearr = dirinfo.GetFiles("*.INI") ''FILE EXTRATION FROM SPECFIC STATE FOLDER ARRAY FILEARR

            For Each files In Filearr 'LOOPING IN THE FILE ARRAY FILEARR
                INC = INC + 1
                Dtrw = DtForm.NewRow
                'IF COLUMN NAME AND INDEX NAME 2nd COLUMN OF THE GRID COLUMN SHOULD BE SAME THEN USE THIS LOGIC , CAUSE ITS FILE SEARCHING NA .INI AND .XLS CHANGING STUFF BECAUSE WE DONT HAVE
                'LOCATION INDICATION OF FILE IN .INI FILE ,SO STATE FOLDER .INI XLS ARE SAME AND WE ARE SEARCHING WITH INI AND CHANGING INI WITH XLS 

                If InStr(files.Name, ".ini", CompareMethod.Binary) <> 0 Then
                    Dtrw.Item(1) = Replace(files.Name, ".ini", ".xls")
                ElseIf InStr(files.Name, ".INI", CompareMethod.Binary) <> 0 Then
                    Dtrw.Item(1) = Replace(files.Name, ".INI", ".xls")
                Else
                    Dtrw.Item(1) = Replace(files.Name, ".ini", ".xls")
                End If

                ' The Type column is chosen by a substring in the file name: names containing
                ' "ANNEX_" are annexures, names containing "EF_" are e-filing formats, and all
                ' others are plain VAT forms. The ANNEX_ test comes first.
                If InStr(files.Name, "ANNEX_") <> 0 Then
                    Dtrw.Item(2) = "Vat Forms Annextures"
                ElseIf InStr(files.Name, "EF_") <> 0 Then
                    Dtrw.Item(2) = "E filling formats"
                Else
                    Dtrw.Item(2) = "Vat Forms"
                End If

                'INSERTING CHECKBOX AS UNTICKED
                Dtrw.Item(0) = "False"
                DtForm.Rows.Add(Dtrw) 'INSERT THE DATA TO DATATABLE DTFORM
            Next
            ' Rebinding the grid to the new table replaces the rows from any earlier call.
            DtGrid.DataSource = DtForm 'SET THE DTFORM TO GRID ,TO LIST IN THE OUT GRID

        Catch EX As Exception
            ErrorHandler.WriteErrorLog("frmMain", "Load state", EX.Message, True)
        End Try
    End Sub

    Private Sub lblGovt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim str_url As String
        Dim dom As New XmlDocument
        Dim ch As XmlNode
        Dim ch_nodelist As XmlNodeList
        Try

            ' Reads VAT_Config.XML. Under the first CONFIG/VAT node, each child's second child
            ' holds a state name and its third child holds a URL; only the first entry that
            ' matches sState is opened.
            If FileIO.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\VAT_Config.XML") Then

                'MAKING DOMDOCUMENT TO LOAD VAT XML
                dom.Load(My.Application.Info.DirectoryPath & "\VAT_Config.XML")

                'GETTING THE VAR_Config.XML DOMDOCUMENT
                ch_nodelist = dom.SelectNodes("CONFIG/VAT")

                For Each ch In ch_nodelist.Item(0).ChildNodes
                    'CHECKING WHETHER THE STATE CURRENTLY RUNNING
                    If sState = ch.ChildNodes.Item(1).InnerText Then
                        str_url = ch.ChildNodes.Item(2).InnerText

                        'LAUNCHING THE INTERNET EXPLORER TAB WITH VAT GOVT URL IN VAT XML FILE
                        Call System.Diagnostics.Process.Start(str_url)
                        Exit Sub
                    End If
                Next
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog("frmmain", "lblGovt click", ex.Message, True)
        End Try
    End Sub
    'Command button click procedure
    Private Sub cmdClose_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        ' After the form is disposed, End terminates the whole process instead of returning to a
        ' caller.
        Me.Dispose()
        End
    End Sub
    'Command button click procedure
    Private Sub cmdVatsummary_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVatsummary.Click
        ' Stores the chosen date range in the shared dtFrom and dtTo before createVatsummary runs.
        ' DoEvents lets pending UI messages be handled before the modal summary dialog opens.
        dtFrom = dtpFrom.Value
        dtTo = dtpTo.Value
        createVatsummary()
        My.Application.DoEvents()
        frmVatSummary.ShowDialog()
    End Sub

    Private Sub cmdVatSettings_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVatSettings.Click

        VatSettings.ShowDialog()
        ' The tooltip is rebuilt from sState after the dialog closes, so it shows the current
        ' state.
        toolTip.SetToolTip(picWebSite, "click here to visit " & sState & " government web site")
    End Sub
    'Picturebox click procedure
    Private Sub lblopen_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Creates sDefPath if it is missing, so Explorer always opens an existing folder.
        If Not System.IO.Directory.Exists(sDefPath) Then
            System.IO.Directory.CreateDirectory(sDefPath)
        End If
        Process.Start("explorer.exe", sDefPath)

    End Sub

End Class
