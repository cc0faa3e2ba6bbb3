Imports System.Data.SqlClient

' The regional language editors as the POS host opens them: on the RLE settings, against the SQL
' Server stand-in (127.0.0.1, login sa) with the catalog eptregdb loaded from 005_EPTRegLib/db.
Public Class EditorTests
    ''' <summary>
    ''' The port and password come from the environment when set, otherwise 1433 and sa.
    ''' </summary>
    Private ReadOnly server As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")
    Private ReadOnly password As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PASSWORD"), "sa")
    Private Const Catalog As String = "eptregdb"

    Public Sub New()
        Init()
    End Sub

    Private Function Db(sql As String, ParamArray values() As Object) As Object
        Dim cs As New SqlConnectionStringBuilder With {.DataSource = server, .InitialCatalog = Catalog, .UserID = "sa", .Password = password}
        Using con As New SqlConnection(cs.ConnectionString), cmd As New SqlCommand(sql, con)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            con.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Function OpenOnSettings(serverName As String, serverPassword As String, product As String) As Object
        Dim ept = NewEPT()
        ' The product code is module state shared by every test, so resetting it keeps a product
        ' set by an earlier test from surviving an unknown product name here.
        ModCommon.glb_RLE_ProductCode = 0
        ept.RLE_Product(product)
        ept.RLE_ServerName(serverName)
        ept.RLE_ServerPassword(serverPassword)
        ept.RLE_ServerDatabaseName(Catalog)
        Return ept
    End Function

    ''' <summary>
    ''' With items 1 to 3 and the editor opened from code 2, the grid should hold 2 and 3. Editing
    ''' the first row saves only item 2, and item 1 stays NULL.
    ''' </summary>
    <Fact>
    Public Sub RegionalLanguageEditorSavesTheItemsRegionalNames()
        Db("DELETE FROM ItemMaster")
        Db("INSERT INTO ItemMaster (ItemCode, ItemName, RegionalName, RegionalFontName) VALUES (1, 'Aspirin', NULL, NULL), (2, 'Paracetamol', NULL, NULL), (3, 'Crocin', N'குரோசின்', 'Latha')")
        Dim ept = OpenOnSettings(server, password, "RPOS6")
        Dim codes As New List(Of Object)
        Dim status = ""
        Dim seen = WithWindows(Sub() ept.ShowRegLanguageEditor(2),
            Sub(editor)
                Dim grid = Find(Of DataGridView)(editor, "grdItems")
                codes.AddRange(From r As DataGridViewRow In grid.Rows Select r.Cells("ItemCode").Value)
                grid.Rows(0).Cells("RegionalName").Value = "பாராசிட்டமால்"
                grid.Rows(0).Cells("RegionalFontName").Value = "Latha"
                Find(Of Button)(editor, "btnSave").PerformClick()
                status = Find(Of Label)(editor, "lblStatus").Text
            End Sub)
        ' Only the editor window opens, titled with product RPOS6.
        Assert.Equal({"Regional Language Editor - RPOS6"}, seen)
        Assert.Equal({2L, 3L}, codes.Select(Function(c) CLng(c)))
        Assert.Equal("Saved 1 item(s).", status)
        Assert.Equal("பாராசிட்டமால்", Db("SELECT RegionalName FROM ItemMaster WHERE ItemCode = @p0", 2))
        Assert.Equal(DBNull.Value, Db("SELECT RegionalName FROM ItemMaster WHERE ItemCode = @p0", 1))
    End Sub

    ''' <summary>
    ''' Here the product is given in lower case and the master still opens. The label shows the
    ''' customer's code and name, and the saved regional name reaches that customer's row.
    ''' </summary>
    <Fact>
    Public Sub CustomerMasterSavesTheCustomersRegionalName()
        Db("DELETE FROM CustomerMaster")
        Db("INSERT INTO CustomerMaster (CustomerCode, CustomerName) VALUES (42, 'Ravi Kumar')")
        Dim ept = OpenOnSettings(server, password, "rpos7")
        Dim shown = ""
        WithWindows(Sub() ept.ShowCustomerMaster(42),
            Sub(master)
                shown = Find(Of Label)(master, "lblCustomer").Text
                Find(Of TextBox)(master, "txtRegionalName").Text = "ரவி குமார்"
                Find(Of Button)(master, "btnSave").PerformClick()
            End Sub)
        Assert.Equal("42 - Ravi Kumar", shown)
        Assert.Equal("ரவி குமார்", Db("SELECT RegionalName FROM CustomerMaster WHERE CustomerCode = @p0", 42))
    End Sub

    ''' <summary>
    ''' Profile 5 has two texts and profile 6 has one, so the grid shows 2 rows; the second row's
    ''' edit is saved under SeqNo 2 of profile 5.
    ''' </summary>
    <Fact>
    Public Sub UnicodeEditorSavesTheProfilesRegionalTexts()
        Db("DELETE FROM ProfileRegionalText")
        Db("DELETE FROM BuyerMaster")
        Db("INSERT INTO BuyerMaster (ProfileId, BuyerName) VALUES (5, 'Medishop')")
        Db("INSERT INTO ProfileRegionalText (ProfileId, SeqNo, OriginalText) VALUES (5, 1, 'Thank you'), (5, 2, 'Visit again'), (6, 1, 'Other')")
        Dim ept = OpenOnSettings(server, password, "DE")
        Dim rows = 0
        Dim seen = WithWindows(Sub() ept.showRegionalEditor(Catalog, 5),
            Sub(editor)
                Dim grid = Find(Of DataGridView)(editor, "grdTexts")
                rows = grid.Rows.Count
                grid.Rows(1).Cells("RegionalText").Value = "மீண்டும் வருக"
                Find(Of Button)(editor, "btnSave").PerformClick()
            End Sub)
        ' The title joins the profile id and its buyer's name.
        Assert.Equal({"Unicode Editor - 5 Medishop"}, seen)
        Assert.Equal(2, rows)
        Assert.Equal("மீண்டும் வருக", Db("SELECT RegionalText FROM ProfileRegionalText WHERE ProfileId = @p0 AND SeqNo = @p1", 5, 2))
    End Sub

    ''' <summary>
    ''' Each case sets one bad setting and expects its message as the last window seen: an empty
    ''' name or password, an unknown product, or a server name the editors refuse in any letter
    ''' case.
    ''' </summary>
    <Theory>
    <InlineData("ShowRegLanguageEditor", "", "sa", "rpos6", "Server name empty.")>
    <InlineData("ShowCustomerMaster", "127.0.0.1", "", "rpos6", "Server password empty.")>
    <InlineData("ShowRegLanguageEditor", "127.0.0.1", "sa", "pos9", "Product not defined.")>
    <InlineData("ShowCustomerMaster", "MyGFT\SQLEXPRESS", "sa", "de", "SQL Localdb not support")>
    <InlineData("showRegionalEditor", "", "sa", "rpos6", "Server name empty.")>
    <InlineData("showRegionalEditor", "mygft", "sa", "rpos6", "SQL Localdb not support")>
    Public Sub EditorsRefuseWithTheirMessage(editorCall As String, serverName As String, serverPassword As String, product As String, message As String)
        Dim ept = OpenOnSettings(serverName, serverPassword, product)
        Dim seen = WithWindows(
            Sub()
                ' The unicode editor takes a catalog and a profile id, so it is called directly;
                ' the others are called by name with code 1.
                If editorCall = "showRegionalEditor" Then ept.showRegionalEditor(Catalog, 5) Else CallByName(ept, editorCall, CallType.Method, 1)
            End Sub)
        ' Only the last window seen is checked, and none of the windows may carry an editor's
        ' title, so a refusal that still opened an editor fails.
        Assert.Equal(message, seen.Last())
        Assert.DoesNotContain(seen, Function(s) s.StartsWith("Regional Language Editor -") OrElse s.StartsWith("Customer Master") OrElse s.StartsWith("Unicode Editor -"))
    End Sub
End Class
