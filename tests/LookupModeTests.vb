Imports System.IO
Imports Xunit

' L1 to L6: look-up mode through the page, on the sample database, in a trial browser session.
' The tests share one database: Products, Categories and Customers are only read; Orders rows are changed by L4 to L6 only.
Public Class LookupModeTests
    Implements IClassFixture(Of Site)

    ''' <summary>
    ''' The class fixture for every test here: xUnit builds one Site for the class and passes the
    ''' same instance to each test's constructor. All these tests therefore see one database and one
    ''' web folder, and the assembly attribute in Site.vb stops them from running at the same time.
    ''' </summary>
    Private ReadOnly oSite As Site

    Public Sub New(ByVal site As Site)
        oSite = site
    End Sub

    ' A trial user connects and presses Look-Up Mode.
    Private Function Enter() As Browser
        ' Trial gets the trial cookie in a throwaway session and returns a second session that
        ' carries it. Connect then clears the settings files and posts Change DB, so each call
        ' starts from a fresh connection in table mode.
        Dim oBrowser As Browser = Browser.Trial(oSite)
        oSite.Connect(oBrowser)
        ' This cookie-carrying second session gets the setup panel. L1 shows that a session which
        ' got its cookie on its own first request is refused.
        oBrowser.Click("btnSQLMode")
        Return oBrowser
    End Function

    ''' <summary>
    ''' Picks the table by auto-postback, then posts Add Field once per name, overriding only
    ''' drpBaseFields. Each post starts from the previous page's form, so fields pile up in the
    ''' order given. Returns the last page, or the table-change page when no field is given.
    ''' </summary>
    Private Shared Function Add(ByVal b As Browser, ByVal sTable As String, ParamArray sFields As String()) As Page
        b.Change("drpBaseTables", sTable)
        For Each sField As String In sFields
            b.Click("btnAddField", Values("drpBaseFields", sField))
        Next
        Return b.Last
    End Function

    ' Chooses a selected field and links it to another table's field (the JOIN).
    Private Shared Sub Link(ByVal b As Browser, ByVal sField As String, ByVal sTable As String, ByVal sKey As String)
        ' The field must already be in drpSelectedFields2, written as [Table].[Field], so the base
        ' table's fields are added first.
        b.Change("drpSelectedFields2", sField)
        b.Change("drpLinkTables", sTable)
        b.Click("btnLink", Values("drpLinkFields", sKey))
    End Sub

    ' Products with their category's name, through Products.CategoryID = Categories.CategoryID.
    Private Shared Function ProdCat(ByVal b As Browser, Optional ByVal sGoToLast As String = Nothing) As Page
        ' Order matters here: CategoryID must be selected before Link can pick it, and the
        ' Categories field is added after the link. L2 shows that the grid then holds three
        ' columns: ProductID, ProductName and CategoryName.
        Add(b, "Products", "ProductID", "ProductName", "CategoryID")
        Link(b, "[Products].[CategoryID]", "Categories", "CategoryID")
        Add(b, "Categories", "CategoryName")
        ' A Nothing sGoToLast drops chkGoToLast from the post, which leaves it unchecked; "on"
        ' checks it.
        Return b.Click("btnExecute", Values("txtLookupList", "ProdCat", "chkGoToLast", sGoToLast))
    End Function

    ' Orders with their customer's name, through Orders.CustomerID = Customers.CustomerID (a text key).
    Private Function Orders() As Browser
        Dim b As Browser = Enter()
        ' L4 and L5 reach OrderID, OrderDate and Freight as objBox0 to objBox2 and the company
        ' name as the objBox4 drop-down. The grid shows those four columns.
        Add(b, "Orders", "OrderID", "OrderDate", "Freight", "CustomerID")
        Link(b, "[Orders].[CustomerID]", "Customers", "CustomerID")
        Add(b, "Customers", "CompanyName")
        ' Returns the browser rather than the page; b.Last holds the executed look-up, which L5
        ' and L6 count from.
        b.Click("btnExecute", Values("txtLookupList", "Ord"))
        Return b
    End Function

    ''' <summary>
    ''' Takes the number before the first space, so "8 records" gives 8. If the label is missing,
    ''' Text returns Nothing and Split throws.
    ''' </summary>
    Private Shared Function Count(ByVal p As Page) As Integer
        Return CInt(p.Text("lblNumRecs").Split(" "c)(0))
    End Function

    ''' <summary>
    ''' Cells 0 and 1 hold the Delete and Edit links, so cell 2 is the look-up's first field; rows
    ''' of two cells or fewer are passed over. Returns Nothing when no row has that value, which L6
    ''' relies on.
    ''' </summary>
    Private Shared Function Row(ByVal p As Page, ByVal sId As String) As List(Of String)
        Return p.Rows("DataGrid1").FirstOrDefault(Function(r) r.Count > 2 AndAlso r(2) = sId)
    End Function

    <Fact>
    Public Sub L1_LookUpModeOpensTheSetupPanelOnlyInATrialSession()
        ' A plain session: Connect's Open gets the trial cookie on its own first request, and the
        ' page refuses look-up mode to it, unlike Enter's second session.
        Dim oFirst As New Browser(oSite)
        oSite.Connect(oFirst)
        Dim oPage As Page = oFirst.Click("btnSQLMode")
        Assert.Equal({"Sorry! Look-up mode is only available in the Professional Edition!"}, oPage.Alerts())
        Assert.False(oPage.Has("pnlSQLMode"))

        oPage = Enter().Last
        Assert.True(oPage.Has("pnlSQLMode"))
        ' All six tables are listed, EventLog included; table mode leaves EventLog out while its
        ' primary-key box is checked.
        Assert.Equal({"Categories", "Customers", "EventLog", "Orders", "Products", "Shippers"}, oPage.Options("drpBaseTables"))
        Assert.Equal(oPage.Options("drpBaseTables"), oPage.Options("drpLinkTables"))
        ' Before any pick, both field lists show the fields of the first table, Categories.
        Assert.Equal({"CategoryID", "CategoryName", "Description"}, oPage.Options("drpBaseFields"))
        Assert.Equal({"CategoryID", "CategoryName", "Description"}, oPage.Options("drpLinkFields"))
    End Sub

    <Fact>
    Public Sub L2_ExecuteRunsTheJoinShowsItsRowsAndSavesTheLookUp()
        Dim b As Browser = Enter()
        Dim oPage As Page = ProdCat(b)
        Const sSQL As String = "SELECT [Products].[ProductID],[Products].[ProductName],[Categories].[CategoryName] FROM [Products] " &
            "INNER JOIN [Categories] ON [Products].[CategoryID]=[Categories].[CategoryID]"
        Assert.Empty(oPage.Alerts())
        Assert.Equal("Look-Up Mode (ProdCat)", oPage.Text("lblMode"))
        ' Eight is every product, so the inner join drops no row.
        Assert.Equal("8 records", oPage.Text("lblNumRecs"))
        ' Row 0 is the header. Skip(2) passes the Delete and Edit columns, and the linking
        ' CategoryID is not shown, matching the select list in sSQL.
        Assert.Equal({"ProductID", "ProductName", "CategoryName"}, oPage.Rows("DataGrid1")(0).Skip(2))
        ' Row 3 is the third data row, which is ProductID 3.
        Assert.Equal({"Delete", "Edit", "3", "Aniseed Syrup", "Condiments"}, oPage.Rows("DataGrid1")(3))
        ' The files go beside Main.aspx and are named after txtLookupList. The .sql file starts
        ' with the SQL twice and then the key field.
        Assert.Equal({sSQL, sSQL, "[Products].[ProductID]", "4"}, File.ReadLines(Path.Combine(oSite.Web, "ProdCat.sql")).Take(4))
        Assert.Equal("[Products].[CategoryID],[Categories] ON [Products].[CategoryID]=[Categories].[CategoryID]",
                     File.ReadAllLines(Path.Combine(oSite.Web, "ProdCat.txt"))(3))
        ' The list file is named after the database and holds the saved look-up's name after its
        ' first line.
        Assert.Equal({"0", "ProdCat"}, File.ReadAllLines(Path.Combine(oSite.Web, "Northwind-LookupList.lst")))
        ' The setup panel shows the SQL built.
        Assert.Equal(sSQL, b.Click("btnSetup").Text("lblSQL"))
        ' With the fields cleared and Orders.Weight added, the value shows all its digits,
        ' 12.3456789, with no currency format.
        b.Click("btnRemoveAllFields")
        Add(b, "Orders", "OrderID", "Weight")
        Assert.Equal({"10248", "12.3456789"}, Row(b.Click("btnExecute", Values("txtLookupList", "Weight")), "10248").Skip(2))
    End Sub

    <Fact>
    Public Sub L2_FieldListRulesAndTheAlertsBeforeExecute()
        Dim b As Browser = Enter()
        ' Execute is refused while the field list is empty, before the name is checked.
        Assert.Equal({"No field selected!"}, b.Click("btnExecute", Values("txtLookupList", "X")).Alerts())
        ' The second CustomerID is refused with an alert, and the list keeps one entry.
        Dim oPage As Page = Add(b, "Customers", "CustomerID", "CustomerID")
        Assert.Equal({"""[Customers].[CustomerID]"" has already been selected!"}, oPage.Alerts())
        Assert.Equal({"[Customers].[CustomerID]"}, oPage.Options("drpSelectedFields2"))
        oPage = b.Click("btnAddAllFields")
        ' Add All fills in the rest of the six Customers fields without doubling CustomerID.
        Assert.Equal(6, oPage.Options("drpSelectedFields2").Count)
        oPage = b.Click("btnRemoveField2", Values("drpSelectedFields2", "[Customers].[Phone]"))
        Assert.DoesNotContain("[Customers].[Phone]", oPage.Options("drpSelectedFields2"))
        ' The criteria list follows the selected fields: five are left once Phone is removed.
        Assert.Equal(5, oPage.Options("drpCriteria").Count)
        Assert.Empty(b.Click("btnRemoveAllFields").Options("drpSelectedFields2"))
        Add(b, "Customers", "CustomerID")
        ' An empty name is refused, and no file named only ".sql" is written.
        Assert.Equal({"Please specfify look-up file name!"}, b.Click("btnExecute", Values("txtLookupList", "")).Alerts())
        Assert.False(File.Exists(Path.Combine(oSite.Web, ".sql")))
        ' A look-up of one field: its rows get their delete confirm and no error.
        oPage = b.Click("btnExecute", Values("txtLookupList", "One"))
        Assert.Empty(oPage.Alerts())
        Assert.Contains("return confirm('Are you Sure you want to delete ""ALFKI""?');", Net.WebUtility.HtmlDecode(oPage.Html))
    End Sub

    <Fact>
    Public Sub L2_CriteriaBuilderAndSortShapeTheRows()
        Dim b As Browser = Enter()
        Add(b, "Customers", "CompanyName", "CustomerID", "City")
        ' Adds a first criterion, then clicks Button1, which the test expects to leave the
        ' criteria box empty; Form reads the text area's value.
        b.Click("btnCriteria", Values("drpCriteria", "[Customers].[City]", "drpOperator2", "=", "txtCriteria2", "Nowhere"))
        Assert.Equal("", b.Click("Button1").Form()("txtCriteriaBox"))
        ' "begins with" becomes LIKE 'M%', and the first criterion gets no connector.
        b.Click("btnCriteria", Values("drpCriteria", "[Customers].[City]", "drpOperator2", "begins with", "txtCriteria2", "M"))
        ' The second criterion is joined by drpANDOD's value, "OR " with its trailing space, and
        ' "contains" becomes LIKE '%lfred%'.
        Dim oPage As Page = b.Click("btnCriteria", Values("drpCriteria", "[Customers].[CompanyName]", "drpOperator2", "contains",
                                                     "txtCriteria2", "lfred", "drpANDOD", "OR "))
        Assert.Equal("[Customers].[City] LIKE 'M%' OR [Customers].[CompanyName] LIKE '%lfred%'", oPage.Form()("txtCriteriaBox"))
        ' chkCriteria applies the box, and the rows are sorted by City.
        oPage = b.Click("btnExecute", Values("txtLookupList", "Cust", "chkCriteria", "on", "chkSortField", "on", "drpSortField2", "[Customers].[City]"))
        ' Three customers match: two with M cities plus Alfreds Futterkiste, sorted Berlin,
        ' Mannheim, then ANATR's city. Cell 3 is CustomerID because the fields were added as
        ' CompanyName, CustomerID, City.
        Assert.Equal("3 records", oPage.Text("lblNumRecs"))
        Assert.Equal({"ALFKI", "BLAUS", "ANATR"}, oPage.Rows("DataGrid1").Skip(1).Take(3).Select(Function(r) r(3)))
        Assert.Equal({"Delete", "Edit", "Blauer See Delikatessen", "BLAUS", "Mannheim"}, oPage.Rows("DataGrid1")(2))
        ' A row's Edit and Delete carry its key, wherever the key's column stands.
        Assert.Contains("setId(&#39;ALFKI&#39;)", oPage.Html)
        ' Without the Criteria check box the criteria are kept but not applied.
        b.Click("btnSetup")
        ' btnSetup returns to the setup form, and a Nothing value drops chkCriteria from the post,
        ' so all five customers come back.
        Assert.Equal("5 records", b.Click("btnExecute", Values("chkCriteria", Nothing)).Text("lblNumRecs"))
    End Sub

    <Fact>
    Public Sub L3_SavedLookUpsReloadPickDeleteAndPage()
        Dim b As Browser = Enter()
        Add(b, "Customers", "CustomerID", "CompanyName")
        ' Saves a first look-up so that the list holds two.
        b.Click("btnExecute", Values("txtLookupList", "Cust"))
        b.Click("btnSetup")
        b.Click("btnRemoveAllFields")
        ProdCat(b, "on")
        ' A reload runs the current look-up again, here on its last page (Go to last page).
        Dim oPage As Page = b.Get()
        Assert.Equal("Look-Up Mode (ProdCat)", oPage.Text("lblMode"))
        ' At five rows a page, the eight products end on page 2 with 6, 7 and 8.
        Assert.Equal("8", Row(oPage, "8")(2))
        ' The pager's "1" link goes to page 1; Next, First and Last then move between the two
        ' pages, with row 1 as each page's first data row.
        Assert.Equal("1", b.ClickLink("1").Rows("DataGrid1")(1)(2))
        Assert.Equal("6", b.Click("btnNextRec").Rows("DataGrid1")(1)(2))
        Assert.Equal("1", b.Click("btnFirstRec").Rows("DataGrid1")(1)(2))
        Assert.Equal("6", b.Click("btnLastRec").Rows("DataGrid1")(1)(2))
        ' Another from the list loads its fields; Execute SQL runs it.
        oPage = b.Click("btnSetup")
        Assert.Equal({"Cust", "ProdCat"}, oPage.Options("drpLookupList"))
        ' Picking Cust by auto-postback loads its fields in the order they were added.
        oPage = b.Change("drpLookupList", "Cust")
        Assert.Equal({"[Customers].[CustomerID]", "[Customers].[CompanyName]"}, oPage.Options("drpSelectedFields2"))
        oPage = b.Click("btnExecuteSQL")
        Assert.Equal("Look-Up Mode (Cust)", oPage.Text("lblMode"))
        Assert.Equal({"Delete", "Edit", "ALFKI", "Alfreds Futterkiste"}, oPage.Rows("DataGrid1")(1))
        ' Delete takes the current one off the list and loads the next.
        b.Click("btnSetup")
        ' Delete drops Cust from the list along with its .sql file, and a reload shows ProdCat,
        ' the one left.
        oPage = b.Click("btnDelete")
        Assert.Equal({"ProdCat"}, oPage.Options("drpLookupList"))
        Assert.False(File.Exists(Path.Combine(oSite.Web, "Cust.sql")))
        Assert.Equal("Look-Up Mode (ProdCat)", b.Get().Text("lblMode"))
    End Sub

    <Fact>
    Public Sub L4_EditFormUpdatesCopiesAndCancels()
        Dim b As Browser = Orders()
        ' Clicks the second Edit link, posting txtId 10249 as the row's onclick would.
        Dim oPage As Page = b.ClickLink("Edit", 1, "10249")
        Dim oForm As Dictionary(Of String, String) = oPage.Form()
        ' The key box is disabled, so Form leaves it out of every later post.
        Assert.Contains("<input type=""text"" value=""10249"" name=""objBox0"" disabled=""disabled""", oPage.Html)
        ' The edit form shows the raw freight, 11.61, where the grid shows currency.
        Assert.Equal({"7/5/1996", "11.61", "Ana Trujillo Emparedados"}, {oForm("objBox1"), oForm("objBox2"), oForm("objBox4")})
        ' The drop-down lists all five customers.
        Assert.Equal(5, oPage.Options("objBox4").Count)
        ' An impossible date is refused with an alert.
        Assert.Equal({"(3) ERROR: Invalid ""OrderDate""!"}, b.Click("btnUpdate", Values("objBox1", "7/45/1996")).Alerts())
        ' A changed drop-down writes the linked table's key; its first value too.
        oPage = b.Click("btnUpdate", Values("objBox1", "8/1/1996", "objBox2", "12.5", "objBox4", "Alfreds Futterkiste"))
        ' Freight 12.5 shows as $12.50. After Skip(2) the cells are OrderID, OrderDate, Freight
        ' and CompanyName.
        Assert.Equal({"10249", "8/1/1996", "$12.50", "Alfreds Futterkiste"}, Row(oPage, "10249").Skip(2))
        b.ClickLink("Edit", 1, "10249")
        oPage = b.Click("btnUpdate", Values("objBox4", "Around the Horn"))
        ' Cell 5 is the company name.
        Assert.Equal("Around the Horn", Row(oPage, "10249")(5))
        Dim nCount As Integer = Count(oPage)
        b.ClickLink("Edit", 1, "10249")
        ' Copy checks the date as Update does, with its own alert.
        Assert.Equal({"(5) ERROR: Invalid ""OrderDate""!"}, b.Click("btnCopy", Values("objBox1", "never")).Alerts())
        ' Copy inserts a new order with the form's values, so the count grows by one.
        oPage = b.Click("btnCopy", Values("objBox1", "9/9/1996"))
        Assert.Equal(nCount + 1, Count(oPage))
        ' The copy is the last row of the last page. The Count > 2 filter passes over the pager
        ' row, and Skip(3) drops Delete, Edit and the new OrderID.
        Assert.Equal({"9/9/1996", "$12.50", "Around the Horn"}, b.Click("btnLastRec").Rows("DataGrid1").Last(Function(r) r.Count > 2).Skip(3))
        b.ClickLink("Edit", 0, "10248")
        ' Cancel after opening an edit form leaves the count as it was.
        Assert.Equal(nCount + 1, Count(b.Click("btnCancel")))

        ' A bit field first in the look-up gets its check box in the edit and the new-record forms.
        b.Click("btnSetup")
        b.Click("btnRemoveAllFields")
        Add(b, "Products", "Discontinued", "ProductID", "ProductName")
        b.Click("btnExecute", Values("txtLookupList", "Disc"))
        ' Product 4's Discontinued box comes up checked.
        Assert.Contains("id=""objBox0"" type=""checkbox"" name=""objBox0"" checked=""checked""", b.ClickLink("Edit", 0, "4").Html)
        b.Click("btnCancel")
        Assert.Contains("id=""objBox0"" type=""checkbox""", b.Click("btnAddNew").Html)
    End Sub

    <Fact>
    Public Sub L5_NewRecordFormAddsARecord()
        Dim b As Browser = Orders()
        Dim nCount As Integer = Count(b.Last)
        ' The first click opens the form and relabels the button "Add Record". Click posts that
        ' label, so the next click on btnAddNew submits the form.
        Dim oPage As Page = b.Click("btnAddNew")
        Assert.Equal("Add Record", oPage.ButtonText("btnAddNew"))
        ' The key box is empty, OrderDate defaults to today in M/d/yyyy, and Freight is empty.
        Assert.Equal({"", Date.Today.ToString("M/d/yyyy"), ""}, {oPage.Form()("objBox0"), oPage.Form()("objBox1"), oPage.Form()("objBox2")})
        Assert.Equal(nCount, Count(b.Click("btnCancel")))
        b.Click("btnAddNew")
        ' A bad date is refused with an alert.
        Assert.Equal({"(5) ERROR: Invalid ""OrderDate""!"}, b.Click("btnAddNew", Values("objBox1", "someday")).Alerts())
        oPage = b.Click("btnAddNew", Values("objBox1", "12/24/1996", "objBox2", "7", "objBox4", "Blauer See Delikatessen"))
        Assert.Equal(nCount + 1, Count(oPage))
        ' The new order is the last row of the last page; Skip(3) drops Delete, Edit and its
        ' OrderID.
        Assert.Equal({"12/24/1996", "$7.00", "Blauer See Delikatessen"}, b.Click("btnLastRec").Rows("DataGrid1").Last(Function(r) r.Count > 2).Skip(3))
    End Sub

    <Fact>
    Public Sub L6_DeleteARecordThenBackToTableMode()
        Dim b As Browser = Orders()
        Dim nCount As Integer = Count(b.Last)
        ' With no sId, Values gives txtId Nothing and Click drops it from the post, so the page
        ' has no row to delete.
        Assert.Equal({"No Record Selected!"}, b.ClickLink("Delete", 2).Alerts())
        ' The third Delete link, with txtId 10250, removes that order.
        Dim oPage As Page = b.ClickLink("Delete", 2, "10250")
        Assert.Equal(nCount - 1, Count(oPage))
        Assert.Null(Row(oPage, "10250"))
        ' Back in table mode, the mode is written as the settings file's first line, and the first
        ' table, Categories, opens with its setup panel.
        oPage = b.Click("btnTableMode")
        Assert.Equal("Table Mode [Categories]", oPage.Text("lblMode"))
        Assert.True(oPage.Has("pnlSetup"))
        Assert.Equal("TABLE_MODE", File.ReadLines(Path.Combine(oSite.Web, "MobileWebDB_SQLServer.cfg")).First())
        ' btnSetup toggles to the grid of Categories.
        Assert.Equal({"Delete", "Edit", "1", "Beverages", "Soft drinks, coffees, teas, beers, and ales"}, b.Click("btnSetup").Rows("DataGrid1")(1))
    End Sub
End Class
