' Lets the user pick a country and a region for VAT forms from VAT_Config.XML, and saves the pair
' as the new contents of the vat_forms table. On load, LoadCountry reads the saved pair from the
' database. It fills the country list from CONFIG/COUNTRY_MASTER and the region list from the
' CONFIG/VAT entries for the chosen country, then restores the saved selections. Changing the
' country refills the regions, and changing the region rebuilds DtForm from the .xls files in that
' region's folder under Forms. The set button saves the pair, keeps the region in sState,
' refreshes frmMain and closes the form.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports System.Data
#End Region
Public Class VatSettings
#Region "Variables"
    ''' <summary>
    ''' Replaced on each LoadState call with untyped Select, FormName and Type columns, holding one
    ''' row for each .xls form found for the current region.
    ''' </summary>
    Dim DtForm As New DataTable
    ''' <summary>
    ''' Row buffer for LoadState. Each loop pass points it at a fresh row before adding that row to
    ''' DtForm.
    ''' </summary>
    Dim Dtrw As DataRow
    Dim clobj As New classConnection
    Dim DTloadrs As DataTable
#End Region

    ''' <summary>
    ''' Turns the set button on once both boxes have text. This covers the first showing after Load
    ''' has disabled it. This handler never disables the button when a box is empty.
    ''' </summary>
    Private Sub VatSettings_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If (cmbcountry.Text <> "" And Cmbstate.Text <> "") Then
            cmdset.Enabled = True
        End If
    End Sub

    Private Sub VatSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' LoadCountry selects entries that can enable cmdset through the region handler, so the
        ' button is disabled afterwards. Activated then turns it back on when both boxes hold
        ' text.
        Try
            LoadCountry()
            cmbcountry.Enabled = True
            Cmbstate.Enabled = True
            cmdset.Enabled = False
        Catch ex As Exception
            WriteErrorLog("VAtSettings", "VatSettings_Load", ex.Message, True)
        End Try
    End Sub


    Private Sub Cmbstate_SelectedIndexChanged_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cmbstate.SelectedIndexChanged
        ' The form list follows the selected region, so it is rebuilt on each region change,
        ' before the button check.
        LoadState()
        If (cmbcountry.Text <> "" And Cmbstate.Text <> "") Then
            cmdset.Enabled = True
        End If

    End Sub
        
    Private Sub cmdset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdset.Click
        Try
            Dim xmlDoc As New XmlDocument
            ' A disabled region box makes the click refill the region list for the current country
            ' and enable the box again. An enabled box makes the click save the current pair.
            If Me.Cmbstate.Enabled = False Then


                If FileIO.FileSystem.FileExists((My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")) Then

                    xmlDoc.Load(My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")
                    Dim xmlElem As XmlNodeList = xmlDoc.SelectNodes("CONFIG/VAT")
                    Dim xmlElem1 As XmlNode
                    Me.Cmbstate.Items.Clear()


                    ' Each child of the first CONFIG/VAT node holds a country in its first child
                    ' and a region in its second. Matching ignores case and outer spaces, so "
                    ' india " matches "INDIA". If no VAT node exists, Item(0) is Nothing, and the
                    ' loop throws into the Catch.
                    For Each xmlElem1 In xmlElem.Item(0).ChildNodes

                        If Trim(UCase(Me.cmbcountry.Text)) = Trim(UCase(xmlElem1.ChildNodes.Item(0).InnerText)) Then
                            Me.Cmbstate.Items.Add((xmlElem1.ChildNodes.Item(1).InnerText))
                        End If


                    Next

                    ' The first entry is selected only when something matched, because setting
                    ' index 0 on an empty list throws.
                    If Me.Cmbstate.Items.Count <> 0 Then
                        Me.Cmbstate.SelectedIndex = 0
                    End If

                    Me.Cmbstate.Enabled = True
                    
                End If
            Else
                ' The table is emptied before the insert so that it holds only the new pair when
                ' LoadCountry next reads VF_FORM_NAME and VF_COUNTRY. Single quotes are doubled
                ' for SQL, so St. John's is sent as St. John''s.
                Cnobj.ExecuteQry("truncate table vat_forms ", SQLCONN, True)
                Cnobj.ExecuteQry("insert into vat_forms( VF_FORM_NAME,VF_COUNTRY) values('" & Replace(Cmbstate.Text, "'", "''") & "','" & Replace(cmbcountry.Text, "'", "''") & "') ", SQLCONN, True)
                ' sState keeps the saved region for the country label handlers, which save it
                ' again with a new country.
                sState = Cmbstate.Text
                Me.cmbcountry.Enabled = False
                Me.Cmbstate.Enabled = False
            End If
            ' This runs after either branch. So frmMain is refreshed and the form closes even when
            ' the click only refilled the region list.
            frmMain.LoadState()
            Me.Close()
        Catch ex As Exception
            WriteErrorLog("frmMain", "lblstate click", ex.Message, True)
        End Try

    End Sub
    Public Sub LoadState()
        ' The new table is created before the Try. If the region folder is missing, GetFiles
        ' throws, the error is logged, and DtForm is left with its columns but no rows.
        DtForm = New DataTable
        Try
            Dim iCnt As Integer
            Dim odir As DirectoryInfo

            DtForm.Columns.Add("Select")
            DtForm.Columns.Add("FormName")
            DtForm.Columns.Add("Type")


            ' An empty region text makes this the Forms folder itself, so its own .xls files are
            ' listed.
            odir = New DirectoryInfo(My.Application.Info.DirectoryPath & "\Forms\" & Me.Cmbstate.Text)

            For Each ofile As FileInfo In odir.GetFiles("*.xls")
                iCnt = iCnt + 1
                Dtrw = DtForm.NewRow
                Dtrw.Item(1) = ofile.Name
                ' The ANNEX_ test runs first, so ANNEX_EF_1.xls is typed as an annexure. InStr
                ' finds the text anywhere in the name, not only at its start.
                If InStr(ofile.Name, "ANNEX_") <> 0 Then
                    Dtrw.Item(2) = "Vat Forms Annextures"
                ElseIf InStr(ofile.Name, "EF_") <> 0 Then
                    Dtrw.Item(2) = "E filling formats"
                Else
                    Dtrw.Item(2) = "Vat Forms"
                End If

                ' Select starts as the string False for every file, because the columns hold
                ' strings.
                Dtrw.Item(0) = "False"
                DtForm.Rows.Add(Dtrw)
            Next

        Catch ex As Exception
            WriteErrorLog("frmMain", "Load state", ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Works like cmdset_Click but for the country. A disabled country box is refilled from
    ''' CONFIG/COUNTRY_MASTER. Otherwise the pair is saved with sState rather than the region box,
    ''' so the region that cmdset_Click stored is kept.
    ''' </summary>
    Private Sub lblcountry_Click_1(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim xmlDoc As New XmlDocument
            If Me.cmbcountry.Enabled = False Then


                If FileIO.FileSystem.FileExists((My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")) Then

                    xmlDoc.Load(My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")
                    Dim xmlElem As XmlNodeList = xmlDoc.SelectNodes("CONFIG/COUNTRY_MASTER")
                    Dim xmlElem1 As XmlNode
                    Me.cmbcountry.Items.Clear()
                    For Each xmlElem1 In xmlElem.Item(0).ChildNodes
                        ' The first child of each COUNTRY_MASTER entry gives the name. An entry
                        ' with no children makes Item(0) Nothing, and the line throws into the
                        ' Catch.
                        Me.cmbcountry.Items.Add((xmlElem1.ChildNodes.Item(0).InnerText))
                    Next

                    If Me.cmbcountry.Items.Count <> 0 Then
                        Me.cmbcountry.SelectedIndex = 0
                    End If
                    Me.cmbcountry.Enabled = True
                End If
            Else
                Cnobj.ExecuteQry("truncate table vat_forms ", SQLCONN, True)
                Cnobj.ExecuteQry("insert into vat_forms( VF_FORM_NAME,VF_COUNTRY) values('" & Replace(sState, "'", "''") & "','" & Replace(cmbcountry.Text, "'", "''") & "') ", SQLCONN, True)
                Me.cmbcountry.Enabled = False
            End If
        Catch ex As Exception
            WriteErrorLog("frmmain", "lblcountry click", ex.Message, True)
        End Try

    End Sub

    Private Sub lblState_Click(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Same steps as the two branches of cmdset_Click, but it does not set sState, refresh frmMain
    ''' or close the form.
    ''' </summary>
    Private Sub lblState_Click_1(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim xmlDoc As New XmlDocument
            If Me.Cmbstate.Enabled = False Then


                If FileIO.FileSystem.FileExists((My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")) Then

                    xmlDoc.Load(My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")
                    Dim xmlElem As XmlNodeList = xmlDoc.SelectNodes("CONFIG/VAT")
                    Dim xmlElem1 As XmlNode
                    Me.Cmbstate.Items.Clear()
                    For Each xmlElem1 In xmlElem.Item(0).ChildNodes

                        If Trim(UCase(Me.cmbcountry.Text)) = Trim(UCase(xmlElem1.ChildNodes.Item(0).InnerText)) Then
                            Me.Cmbstate.Items.Add((xmlElem1.ChildNodes.Item(1).InnerText))
                        End If

                    Next

                    If Me.Cmbstate.Items.Count <> 0 Then
                        Me.Cmbstate.SelectedIndex = 0
                    End If

                    Me.Cmbstate.Enabled = True
                End If
            Else
                Cnobj.ExecuteQry("truncate table vat_forms ", SQLCONN, True)
                Cnobj.ExecuteQry("insert into vat_forms( VF_FORM_NAME,VF_COUNTRY) values('" & Replace(Cmbstate.Text, "'", "''") & "','" & Replace(cmbcountry.Text, "'", "''") & "') ", SQLCONN, True)
                Me.cmbcountry.Enabled = False
                Me.Cmbstate.Enabled = False
            End If
        Catch ex As Exception
            WriteErrorLog("frmMain", "lblstate click", ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' The saved pair is read from vat_forms first and applied only at the end, after both lists
    ''' are built, because building them changes the box texts.
    ''' </summary>
    Public Sub LoadCountry()
        Try
            Dim State As String = Cnobj.GetValueFromTbl("select VF_FORM_NAME from vat_forms", SQLCONN, True)
            ' ISNULL makes a NULL country come back as an empty string.
            Dim Country As String = Cnobj.GetValueFromTbl("SELECT isnull(VF_COUNTRY,'') FROM vat_forms", SQLCONN, True)
            Dim xmlDoc As New XmlDocument
            If FileIO.FileSystem.FileExists((My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")) Then

                xmlDoc.Load(My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")
                Dim xmlElem As XmlNodeList = xmlDoc.SelectNodes("CONFIG/COUNTRY_MASTER")
                Dim xmlElem1 As XmlNode
                Me.cmbcountry.Items.Clear()
                For Each xmlElem1 In xmlElem.Item(0).ChildNodes
                    Me.cmbcountry.Items.Add((xmlElem1.ChildNodes.Item(0).InnerText))
                Next

                If Me.cmbcountry.Items.Count <> 0 Then
                    ' Selecting the first country raises cmbcountry_SelectedIndexChanged, which
                    ' fills the region list once. The block below builds it again for the same
                    ' country.
                    Me.cmbcountry.SelectedIndex = 0
                End If
                Me.cmbcountry.Enabled = True
            End If

            If FileIO.FileSystem.FileExists((My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")) Then

                xmlDoc.Load(My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")
                Dim xmlElem As XmlNodeList = xmlDoc.SelectNodes("CONFIG/VAT")
                Dim xmlElem1 As XmlNode
                Me.Cmbstate.Items.Clear()
                ' As in the country-change handler, only the regions of the chosen country are listed.
                For Each xmlElem1 In xmlElem.Item(0).ChildNodes
                    If Trim(UCase(Me.cmbcountry.Text)) = Trim(UCase(xmlElem1.ChildNodes.Item(0).InnerText)) Then
                        Me.Cmbstate.Items.Add((xmlElem1.ChildNodes.Item(1).InnerText))
                    End If
                Next

                If Me.Cmbstate.Items.Count <> 0 Then
                    Me.Cmbstate.SelectedIndex = 0
                End If
                Me.Cmbstate.Enabled = True
            End If

            ' Restores the saved values after both lists are filled. Setting the country can raise
            ' its SelectedIndexChanged if the index changes, which rebuilds the region list and
            ' picks its first entry, so the saved region is set after it.
            Me.cmbcountry.Text = Country
            Me.Cmbstate.Text = State

        Catch ex As Exception
            WriteErrorLog("frmMain", "Load country", ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as lblcountry_Click_1: either it refills the countries or it saves the pair with
    ''' sState.
    ''' </summary>
    Private Sub lblcountry_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim xmlDoc As New XmlDocument
            If Me.cmbcountry.Enabled = False Then


                If FileIO.FileSystem.FileExists((My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")) Then

                    xmlDoc.Load(My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")
                    Dim xmlElem As XmlNodeList = xmlDoc.SelectNodes("CONFIG/COUNTRY_MASTER")
                    Dim xmlElem1 As XmlNode
                    Me.cmbcountry.Items.Clear()
                    For Each xmlElem1 In xmlElem.Item(0).ChildNodes
                        Me.cmbcountry.Items.Add((xmlElem1.ChildNodes.Item(0).InnerText))
                    Next

                    If Me.cmbcountry.Items.Count <> 0 Then
                        Me.cmbcountry.SelectedIndex = 0
                    End If
                    Me.cmbcountry.Enabled = True
                End If
            Else
                Cnobj.ExecuteQry("truncate table vat_forms ", SQLCONN, True)
                Cnobj.ExecuteQry("insert into vat_forms( VF_FORM_NAME,VF_COUNTRY) values('" & Replace(sState, "'", "''") & "','" & Replace(cmbcountry.Text, "'", "''") & "') ", SQLCONN, True)
                Me.cmbcountry.Enabled = False
            End If
        Catch ex As Exception
            WriteErrorLog("frmmain", "lblcountry click", ex.Message, True)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the region list for the new country and selects its first region. That selection
    ''' raises the region change handler, which reloads DtForm. A country with no VAT entries leaves
    ''' the region list empty but enabled.
    ''' </summary>
    Private Sub cmbcountry_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbcountry.SelectedIndexChanged
        Try
            Dim xmlDoc As New XmlDocument
            If FileIO.FileSystem.FileExists((My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")) Then

                xmlDoc.Load(My.Application.Info.DirectoryPath & "\" & "VAT_Config.XML")
                Dim xmlElem As XmlNodeList = xmlDoc.SelectNodes("CONFIG/VAT")
                Dim xmlElem1 As XmlNode
                Me.Cmbstate.Items.Clear()
                For Each xmlElem1 In xmlElem.Item(0).ChildNodes

                    If Trim(UCase(Me.cmbcountry.Text)) = Trim(UCase(xmlElem1.ChildNodes.Item(0).InnerText)) Then
                        Me.Cmbstate.Items.Add((xmlElem1.ChildNodes.Item(1).InnerText))
                    End If

                Next

                If Me.Cmbstate.Items.Count <> 0 Then
                    Me.Cmbstate.SelectedIndex = 0
                End If

                Me.Cmbstate.Enabled = True
            End If
        Catch ex As Exception
            WriteErrorLog("frmmain", "cmbcountry SelectedIndexChanged", ex.Message, True)
        End Try
    End Sub

    Private Sub optOpeno_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub
End Class
