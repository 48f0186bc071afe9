Imports System.IO
Imports Xunit

' T1 to T6: table mode through the page, on the sample database, in a trial browser session.
Public Class TableModeTests
    Implements IClassFixture(Of Site)

    ''' <summary>
    ''' One Site per class, built by xUnit and passed to every test; all tests here share its
    ''' database.
    ''' </summary>
    Private ReadOnly oSite As Site
    ''' <summary>
    ''' A plain session, without Trial's second step. xUnit makes a new instance for each test, so
    ''' each test starts with its own cookies.
    ''' </summary>
    Private ReadOnly oBrowser As Browser

    Public Sub New(ByVal site As Site)
        oSite = site
        oBrowser = New Browser(site)
    End Sub

    ' Connects, then opens the setup panel and picks a table there.
    Private Function OpenTable(ByVal sTable As String) As Page
        ' Connect clears the settings and reconnects, landing in table mode on Categories.
        ' btnSetup then shows the setup panel, where drpTables picks the table by auto-postback.
        oSite.Connect(oBrowser)
        oBrowser.Click("btnSetup")
        Return oBrowser.Change("drpTables", sTable)
    End Function

    ' The first cell of each data row (the pager row left out).
    Private Shared Function Column(ByVal oPage As Page, ByVal nCell As Integer) As List(Of String)
        ' Skip(1) drops the header row and Count > 2 drops the pager row. nCell 2 is the first
        ' field, after the Delete and Edit cells.
        Return oPage.Rows("DataGrid1").Skip(1).Where(Function(r) r.Count > 2).Select(Function(r) r(nCell)).ToList()
    End Function

    <Fact>
    Public Sub ConnectReadsTablesWritesSettingsAndShowsTheFirstTable()
        ' Connecting reads the table list, writes the settings and shows the first table.
        Dim oPage As Page = oSite.Connect(oBrowser)
        Assert.Empty(oPage.Alerts())
        Assert.Equal("Table Mode [Categories]", oPage.Text("lblMode"))
        Assert.Equal("5 records", oPage.Text("lblNumRecs"))
        ' Row 1 is the first data row; cells 0 and 1 are the Delete and Edit links.
        Assert.Equal({"Delete", "Edit", "1", "Beverages", "Soft drinks, coffees, teas, beers, and ales"}, oPage.Rows("DataGrid1")(1))
        Dim sConfig As String() = File.ReadAllLines(Path.Combine(oSite.Web, "MobileWebDB_SQLServer.cfg"))
        ' The settings file starts with the mode, the server as host,port, the database, the user
        ' and the empty password, in that order.
        Assert.Equal({"TABLE_MODE", "127.0.0.1," & oSite.SqlPort, "Northwind", "sa", ""}, sConfig.Take(5))
        ' Categories.dat holds the table's field names, one per line.
        Assert.Equal({"CategoryID", "CategoryName", "Description"}, File.ReadAllLines(Path.Combine(oSite.Web, "Categories.dat")))
        ' The settings file, password and all, is not served.
        Using oClient As New Net.Http.HttpClient
            ' Swapping the page name for the settings file's name requests that file from the same
            ' folder.
            Assert.Equal(Net.HttpStatusCode.Forbidden, oClient.GetAsync(oSite.Url.Replace("Main.aspx", "MobileWebDB_SQLServer.cfg")).Result.StatusCode)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigScreenHasItsDefaultsAndAWrongPasswordIsRefused()
        ' With no settings file, the page shows the config screen instead of a grid.
        oSite.ClearSettings()
        Dim oPage As Page = oBrowser.Open()
        ' The defaults are server (local), Northwind, sa and a page size of 5.
        Assert.Equal({"(local)", "Northwind", "sa", "5"}, {"txtServerName", "txtDatabase", "txtUserName", "txtPageSize"}.Select(Function(s) oPage.Form()(s)))
        ' Only the server and password change; the database and user keep their defaults.
        oPage = oBrowser.Click("btnChangeDB", Values("txtServerName", "127.0.0.1," & oSite.SqlPort, "txtPassword", "wrong"))
        ' A failed connection leaves the config panel up and shows no grid.
        Assert.StartsWith("Error opening database connection.", oPage.Alerts().Single())
        Assert.True(oPage.Has("pnlDBConnect"))
        Assert.False(oPage.Has("DataGrid1"))
    End Sub

    <Fact>
    Public Sub BrowsePagesThroughTheRecordsAndFormatsCellsByType()
        OpenTable("Products")
        ' btnSetup toggles from the setup panel back to the grid.
        Dim oPage As Page = oBrowser.Click("btnSetup")
        ' Eight products at five a page make two pages: 1 to 5 and 6 to 8.
        Assert.Equal("8 records", oPage.Text("lblNumRecs"))
        Assert.Equal("Table Mode [Products]", oPage.Text("lblMode"))
        Assert.Equal({"1", "2", "3", "4", "5"}, Column(oPage, 2))
        ' Previous on the first page and Next on the last page stay where they are.
        Assert.Equal({"1", "2", "3", "4", "5"}, Column(oBrowser.Click("btnPrevRec"), 2))
        Assert.Equal({"6", "7", "8"}, Column(oBrowser.Click("btnNextRec"), 2))
        Assert.Equal({"6", "7", "8"}, Column(oBrowser.Click("btnNextRec"), 2))
        Assert.Equal({"1", "2", "3", "4", "5"}, Column(oBrowser.Click("btnFirstRec"), 2))
        Assert.Equal({"6", "7", "8"}, Column(oBrowser.Click("btnLastRec"), 2))
        ' The pager's number links reach the same two pages.
        Assert.Equal({"1", "2", "3", "4", "5"}, Column(oBrowser.ClickLink("1"), 2))
        Assert.Equal({"6", "7", "8"}, Column(oBrowser.ClickLink("2"), 2))

        OpenTable("Orders")
        ' Select All, then Query, shows every Orders column.
        oBrowser.Click("btnSelectAll")
        oPage = oBrowser.Click("btnQuery")
        ' Cells are formatted by type: an M/d/yyyy date, currency with two decimals, a two-decimal
        ' value, one with all its digits, and a 13-digit integer.
        Assert.Equal({"Delete", "Edit", "10248", "ALFKI", "7/4/1996", "Berlin", "$32.38", "0.00", "12.3456789", "4000000000001"},
                     oPage.Rows("DataGrid1")(1).Take(10))
    End Sub

    <Fact>
    Public Sub SetupChoosesTablesFieldsSortFilterAndPageSizeAndAReloadRestoresThem()
        oSite.Connect(oBrowser)
        Dim oPage As Page = oBrowser.Click("btnSetup")
        ' EventLog is missing while chkShowPrimary is checked, which is its state here.
        Assert.Equal({"Categories", "Customers", "Orders", "Products", "Shippers"}, oPage.Options("drpTables"))
        Assert.Equal("CategoryID", oPage.Text("lblPrimaryKey"))
        ' Picking Customers by auto-postback lists its six columns and shows its key.
        Assert.Equal({"CustomerID", "CompanyName", "ContactName", "City", "Country", "Phone"}, oBrowser.Change("drpTables", "Customers").Options("drpColumns"))
        Assert.Equal("CustomerID", oBrowser.Last.Text("lblPrimaryKey"))
        oBrowser.Change("drpTables", "Categories")
        ' Change with Nothing drops the box from the post, unchecking it, and EventLog appears.
        oPage = oBrowser.Change("chkShowPrimary", Nothing)
        Assert.Contains("EventLog", oPage.Options("drpTables"))
        oPage = oBrowser.Change("chkShowPrimary", "on")
        Assert.DoesNotContain("EventLog", oPage.Options("drpTables"))

        ' After Button3, the test expects Query to ask for the primary key, so the selected list
        ' is left without it.
        oBrowser.Click("Button3")
        Assert.Equal("Primary key must be included!", oBrowser.Click("btnQuery").Alerts().Single())
        ' With only the key selected, Query wants one more field; selecting the key again is
        ' refused.
        oBrowser.Click("btnSelectField", Values("drpColumns", "CategoryID"))
        Assert.Equal("Must select at least 1 field besides primary key field!", oBrowser.Click("btnQuery").Alerts().Single())
        Assert.Equal("""CategoryID"" has already been selected!", oBrowser.Click("btnSelectField", Values("drpColumns", "CategoryID")).Alerts().Single())
        oPage = oBrowser.Click("btnSelectField", Values("drpColumns", "CategoryName"))
        Assert.Equal({"CategoryID", "CategoryName"}, oPage.Options("drpSelectedFields"))
        Assert.Equal({"CategoryID"}, oBrowser.Click("btnRemoveField", Values("drpSelectedFields", "CategoryName")).Options("drpSelectedFields"))
        ' Select All lists every field in table order.
        Assert.Equal({"CategoryID", "CategoryName", "Description"}, oBrowser.Click("btnSelectAll").Options("drpSelectedFields"))
        oBrowser.Click("btnRemoveField", Values("drpSelectedFields", "Description"))
        ' Query sorts by Description but, as the five rows show, does not apply the begins-with
        ' filter; cell 3 is CategoryName.
        oPage = oBrowser.Click("btnQuery", Values("drpSortField", "Description", "drpSelectedFields", "CategoryName",
                                                  "drpOperator", "begins with", "txtCriteria", "con"))
        Assert.Equal({"Delete", "Edit", "4", "Dairy Products"}, oPage.Rows("DataGrid1")(1))
        Assert.Equal({"Dairy Products", "Confections", "Seafood", "Beverages", "Condiments"}, Column(oPage, 3))

        oBrowser.Click("btnSetup")
        ' btnFilter applies the filter: names starting with "con", which are Confections and
        ' Condiments.
        Assert.Equal("2 records", oBrowser.Click("btnFilter").Text("lblNumRecs"))
        ' btnSetup toggles to the grid, still sorted by Description.
        Assert.Equal({"Confections", "Condiments"}, Column(oBrowser.Click("btnSetup"), 3))
        oBrowser.Click("btnSetup")
        ' Each case posts an operator and a value with btnFilter and expects a count. Matching
        ' ignores case, so "seafood" finds Seafood and "TS" finds the two names ending in ts.
        For Each oCase In {({"ends with", "TS"}, 2), ({"contains", "ON"}, 2), ({"=", "seafood"}, 1)}
            Assert.Equal(oCase.Item2 & " records", oBrowser.Click("btnFilter", Values("drpOperator", oCase.Item1(0), "txtCriteria", oCase.Item1(1))).Text("lblNumRecs"))
        Next
        ' Checking chkNoFilter by auto-postback shows all five rows again.
        Assert.Equal("5 records", oBrowser.Change("chkNoFilter", "on").Text("lblNumRecs"))
        oBrowser.Click("btnFilter", Values("drpOperator", "begins with", "txtCriteria", "con"))
        ' A page size of 1 shows one row, while the count stays at the filter's 2.
        oPage = oBrowser.Click("btnChangePageSize", Values("txtPageSize", "1"))

        Assert.Equal({"Confections"}, Column(oPage, 3))
        Assert.Equal("2 records", oPage.Text("lblNumRecs"))
        oPage = oBrowser.Click("btnSetup")
        ' Reopening the setup panel brings back every choice: table, field, operator, text, sort
        ' field and page size.
        Assert.Equal({"Categories", "CategoryName", "begins with", "con", "Description", "1"},
                     {"drpTables", "drpSelectedFields", "drpOperator", "txtCriteria", "drpSortField", "txtPageSize"}.Select(Function(s) oPage.Form()(s)))
        ' The selected list keeps the key and CategoryName.
        Assert.Equal({"CategoryID", "CategoryName"}, oPage.Options("drpSelectedFields"))
    End Sub

    <Fact>
    Public Sub ViewAndEditARecordFieldByField()
        OpenTable("Products")
        oBrowser.Click("btnSelectAll")
        oBrowser.Click("btnQuery")
        ' The Edit link with txtId 2 opens Datagrid2, which has one row per field after its
        ' header. Field n sits at row n + 1 and is edited by the nth Edit link, counting from 0.
        Dim oPage As Page = oBrowser.ClickLink("Edit", 1, "2")
        Assert.Equal({"Edit", "ProductName", "Chang"}, oPage.Rows("Datagrid2")(2))
        Assert.Equal({"Edit", "UnitPrice", "$19.00"}, oPage.Rows("Datagrid2")(5))

        ' Editing a field needs no txtId, because the record stays open.
        oPage = oBrowser.ClickLink("Edit", 1)
        ' The edit form holds the value and replaces the field grid.
        Assert.Equal("Chang", oPage.Form()("txtFieldValue"))
        Assert.False(oPage.Has("Datagrid2"))
        oPage = oBrowser.Click("btnUpdate", Values("txtFieldValue", "Chang Beer"))
        Assert.Equal({"Edit", "ProductName", "Chang Beer"}, oPage.Rows("Datagrid2")(2))

        oPage = oBrowser.ClickLink("Edit", 1)
        ' 41 characters is one past ProductName's 40, so the page shows the error and keeps the
        ' old value.
        oPage = oBrowser.Click("btnUpdate", Values("txtFieldValue", New String("x"c, 41)))
        Assert.Contains("ERROR!!!  Maximum characters allowed=40; Characters entered=41", oPage.Html)
        Assert.Equal({"Edit", "ProductName", "Chang Beer"}, oPage.Rows("Datagrid2")(2))
        oBrowser.ClickLink("Edit", 4)
        ' A non-numeric price is refused, and Cancel leaves $19.00.
        Assert.Equal({"(3) ERROR: Invalid ""UnitPrice""!"}, oBrowser.Click("btnUpdate", Values("txtFieldValue", "cheap")).Alerts())
        Assert.Equal({"Edit", "UnitPrice", "$19.00"}, oBrowser.Click("btnCancel").Rows("Datagrid2")(5))
        oBrowser.ClickLink("Edit", 1)
        ' Cancel goes back to the field grid.
        oPage = oBrowser.Click("btnCancel")
        Assert.True(oPage.Has("Datagrid2"))

        ' Field 7, Discontinued, is edited through a check box; checking it stores 1.
        oPage = oBrowser.ClickLink("Edit", 7)
        Assert.True(oPage.Has("chkValue"))
        oPage = oBrowser.Click("btnUpdate", Values("chkValue", "on"))
        Assert.Equal({"Edit", "Discontinued", "1"}, oPage.Rows("Datagrid2")(8))
        ' Field 0, ProductID, is an identity column and cannot be edited.
        Assert.Equal("Cannot edit identity column!", oBrowser.ClickLink("Edit", 0).Alerts().Single())

        ' btnGrid returns to the record grid, which shows the new name.
        oPage = oBrowser.Click("btnGrid")
        Assert.Equal({"Delete", "Edit", "2", "Chang Beer"}, oPage.Rows("DataGrid1")(2).Take(4))
        OpenTable("Orders")
        oBrowser.Click("btnSelectAll")
        oBrowser.Click("btnQuery")
        oBrowser.ClickLink("Edit", 0, "10248")
        ' Field 8 of order 10248 is a uniqueidentifier, so editing it is refused.
        Assert.Equal("Cannot Edit unique_identifier field type!", oBrowser.ClickLink("Edit", 8).Alerts().Single())

        ' A text key with an apostrophe.
        OpenTable("Customers")
        oBrowser.Click("btnSetup")
        ' The first click opens the new-record form; the second submits it with an apostrophe in
        ' the key.
        oBrowser.Click("btnAddNew")
        oBrowser.Click("btnAddNew", Values("objBox0", "O'BRI", "objBox1", "O'Brien"))
        ' The key reaches txtId with its apostrophe, and the record opens.
        oBrowser.ClickLink("Edit", 0, "O'BRI")
        oBrowser.ClickLink("Edit", 1)
        Assert.Equal({"Edit", "CompanyName", "O'Brien Sons"}, oBrowser.Click("btnUpdate", Values("txtFieldValue", "O'Brien Sons")).Rows("Datagrid2")(2))
        oBrowser.Click("btnGrid")
        oBrowser.ClickLink("Delete", 0, "O'BRI") ' the other tests count the sample's Customers
    End Sub

    <Fact>
    Public Sub DeleteARecordAfterConfirmingAndNothingWithoutARow()
        OpenTable("Orders")
        Dim oPage As Page = oBrowser.Click("btnSetup")
        Assert.Contains("return confirm('Are you Sure you want to delete ""ALFKI""?');", Net.WebUtility.HtmlDecode(oPage.Html))
        ' Delete without txtId: Click drops it from the post, and the page alerts.
        Assert.Equal("No Record Selected!", oBrowser.ClickLink("Delete", 4).Alerts().Single())
        ' The fifth Delete link, with txtId 10252, leaves four orders.
        oPage = oBrowser.ClickLink("Delete", 4, "10252")
        Assert.Equal("4 records", oPage.Text("lblNumRecs"))
        Assert.DoesNotContain("10252", Column(oPage, 2))
        ' Edit without txtId is refused the same way.
        Assert.Equal("No Record Selected!", oBrowser.ClickLink("Edit", 0).Alerts().Single())
    End Sub

    <Fact>
    Public Sub AddARecordThroughTheNewRecordForm()
        OpenTable("Customers")
        oBrowser.Click("btnSelectAll")
        oBrowser.Click("btnQuery")
        Dim oPage As Page = oBrowser.Click("btnAddNew")
        ' There is one label per field, objLabel0 to objLabel5, in the table's order.
        Assert.Equal({"CustomerID", "CompanyName", "ContactName", "City", "Country", "Phone"},
                     Enumerable.Range(0, 6).Select(Function(i) oPage.Text("objLabel" & i)))
        ' btnCancel2 closes the form without adding anything, and the labels are gone.
        oPage = oBrowser.Click("btnCancel2")
        Assert.Equal("5 records", oPage.Text("lblNumRecs"))
        Assert.False(oPage.Has("objLabel0"))

        oBrowser.Click("btnAddNew")
        ' CompanyName gets 44 characters (9 + 35), and the apostrophe in ContactName goes through.
        oPage = oBrowser.Click("btnAddNew", Values("objBox0", "ZOOMS", "objBox1", "Zoom Hara" & New String("z"c, 35), "objBox2", "Zed O'Neil, Purchasing Manager", "objBox3", "Oslo", "objBox4", "Norway", "objBox5", "555"))
        Assert.Empty(oPage.Alerts())
        Assert.Equal("6 records", oPage.Text("lblNumRecs"))
        ' The sixth row falls on page 2, and CompanyName is stored cut to 40 characters, 9 + 31.
        Assert.Equal({"ZOOMS", "Zoom Hara" & New String("z"c, 31), "Zed O'Neil, Purchasing Manager", "Oslo", "Norway", "555"}, oBrowser.ClickLink("2").Rows("DataGrid1")(1).Skip(2))

        OpenTable("Orders")
        oBrowser.Click("btnSetup")
        ' OrderDate, objBox2, defaults to today in M/d/yyyy.
        Assert.Equal(Date.Today.ToString("M/d/yyyy"), oBrowser.Click("btnAddNew").Form()("objBox2"))
        oBrowser.Click("btnCancel2")
        ' A value its column's type refuses is not stored and the table still reads; a date typed M/d/yyyy sorts as a date.
        Dim sRow As String() = {"objBox0", "10260", "objBox1", "ALFKI", "objBox2", "7/6/1996", "objBox5", "0.1"}
        For Each sRefused As String() In {({"objBox2", "notadate"}), ({"objBox4", "cheap"})}
            oBrowser.Click("btnAddNew")
            ' Values keeps the last value for a key, so a refused pair placed after sRow overrides
            ' it: objBox2 "notadate" replaces "7/6/1996", while objBox4 "cheap" is added. Each
            ' must be refused, and the reload must still show five orders.
            Assert.StartsWith("(12) ERROR: Adding Record!", oBrowser.Click("btnAddNew", Values(sRow.Concat(sRefused).ToArray())).Alerts().Single())
            Assert.Equal("5 records", oBrowser.Get().Text("lblNumRecs"))
        Next
        oBrowser.Click("btnAddNew")
        ' The same row without a bad value is stored.
        oBrowser.Click("btnAddNew", Values(sRow))
        oBrowser.Click("btnSetup")
        oBrowser.Click("btnSelectAll")
        oBrowser.Click("btnQuery", Values("drpSortField", "OrderDate"))
        ' Cell 4 is OrderDate; order 10260's 7/6/1996 falls between 7/5 and 7/8 on the first page.
        Assert.Equal({"7/4/1996", "7/5/1996", "7/6/1996", "7/8/1996", "7/8/1996"}, Column(oBrowser.Click("btnFirstRec"), 4))
        ' 10260 is the third row on that page, hence link index 2.
        oBrowser.ClickLink("Delete", 2, "10260") ' the other tests read the sample's Orders
        OpenTable("Products")
        oBrowser.Click("btnSetup")
        ' Field 7, Discontinued, gets a check box in the new-record form.
        Assert.Contains("id=""objBox7"" type=""checkbox""", oBrowser.Click("btnAddNew").Html)
        oBrowser.Click("btnCancel2")
        ' The first record of an empty table whose first field is a bit.
        OpenTable("Shippers")
        oBrowser.Click("btnSetup")
        Assert.Contains("id=""objBox0"" type=""checkbox""", oBrowser.Click("btnAddNew").Html)
        ' "on" checks objBox0, and the table then holds its one record.
        Assert.Equal("1 records", oBrowser.Click("btnAddNew", Values("objBox0", "on", "objBox1", "1", "objBox2", "Speedy Express")).Text("lblNumRecs"))
    End Sub
End Class
