Imports System.IO
Imports Xunit

' T1 to T6: table mode through the page, on the sample database, in a trial browser session.
Public Class TableModeTests
    Implements IClassFixture(Of Site)

    Private ReadOnly oSite As Site
    Private ReadOnly oBrowser As Browser

    Public Sub New(ByVal site As Site)
        oSite = site
        oBrowser = New Browser(site)
    End Sub

    Private Shared Function Values(ByVal ParamArray sPairs As String()) As Dictionary(Of String, String)
        Dim oValues As New Dictionary(Of String, String)
        For i As Integer = 0 To sPairs.Length - 1 Step 2
            oValues(sPairs(i)) = sPairs(i + 1)
        Next
        Return oValues
    End Function

    ' Connects, then opens the setup panel and picks a table there.
    Private Function OpenTable(ByVal sTable As String) As Page
        oSite.Connect(oBrowser)
        oBrowser.Click("btnSetup")
        Return oBrowser.Change("drpTables", sTable)
    End Function

    ' The first cell of each data row (the pager row left out).
    Private Shared Function Column(ByVal oPage As Page, ByVal nCell As Integer) As List(Of String)
        Return oPage.Rows("DataGrid1").Skip(1).Where(Function(r) r.Count > 2).Select(Function(r) r(nCell)).ToList()
    End Function

    <Fact>
    Public Sub ConnectReadsTablesWritesSettingsAndShowsTheFirstTable()
        Dim oPage As Page = oSite.Connect(oBrowser)
        Assert.Empty(oPage.Alerts())
        Assert.Equal("Table Mode [Categories]", oPage.Text("lblMode"))
        Assert.Equal("5 records", oPage.Text("lblNumRecs"))
        Assert.Equal({"Delete", "Edit", "1", "Beverages", "Soft drinks, coffees, teas, beers, and ales"}, oPage.Rows("DataGrid1")(1))
        Dim sConfig As String() = File.ReadAllLines(Path.Combine(oSite.Web, "MobileWebDB_SQLServer.cfg"))
        Assert.Equal({"TABLE_MODE", "127.0.0.1," & oSite.SqlPort, "Northwind", "sa", ""}, sConfig.Take(5))
        Assert.Equal({"CategoryID", "CategoryName", "Description"}, File.ReadAllLines(Path.Combine(oSite.Web, "Categories.dat")))
    End Sub

    <Fact>
    Public Sub ConfigScreenHasItsDefaultsAndAWrongPasswordIsRefused()
        oSite.ClearSettings()
        Dim oPage As Page = oBrowser.Open()
        Assert.Equal({"(local)", "Northwind", "sa", "5"}, {"txtServerName", "txtDatabase", "txtUserName", "txtPageSize"}.Select(Function(s) oPage.Form()(s)))
        oPage = oBrowser.Click("btnChangeDB", Values("txtServerName", "127.0.0.1," & oSite.SqlPort, "txtPassword", "wrong"))
        Assert.StartsWith("Error opening database connection.", oPage.Alerts().Single())
        Assert.True(oPage.Has("pnlDBConnect"))
        Assert.False(oPage.Has("DataGrid1"))
    End Sub

    <Fact>
    Public Sub BrowsePagesThroughTheRecordsAndFormatsCellsByType()
        OpenTable("Products")
        Dim oPage As Page = oBrowser.Click("btnSetup")
        Assert.Equal("8 records", oPage.Text("lblNumRecs"))
        Assert.Equal("Table Mode [Products]", oPage.Text("lblMode"))
        Assert.Equal({"1", "2", "3", "4", "5"}, Column(oPage, 2))
        Assert.Equal({"1", "2", "3", "4", "5"}, Column(oBrowser.Click("btnPrevRec"), 2))
        Assert.Equal({"6", "7", "8"}, Column(oBrowser.Click("btnNextRec"), 2))
        Assert.Equal({"6", "7", "8"}, Column(oBrowser.Click("btnNextRec"), 2))
        Assert.Equal({"1", "2", "3", "4", "5"}, Column(oBrowser.Click("btnFirstRec"), 2))
        Assert.Equal({"6", "7", "8"}, Column(oBrowser.Click("btnLastRec"), 2))
        Assert.Equal({"1", "2", "3", "4", "5"}, Column(oBrowser.ClickLink("1"), 2))
        Assert.Equal({"6", "7", "8"}, Column(oBrowser.ClickLink("2"), 2))

        OpenTable("Orders")
        oBrowser.Click("btnSelectAll")
        oPage = oBrowser.Click("btnQuery")
        Assert.Equal({"Delete", "Edit", "10248", "ALFKI", "7/4/1996", "Berlin", "$32.38", "0.00", "12.5", "4000000000001"},
                     oPage.Rows("DataGrid1")(1).Take(10))
    End Sub

    <Fact>
    Public Sub SetupChoosesTablesFieldsSortFilterAndPageSizeAndAReloadRestoresThem()
        oSite.Connect(oBrowser)
        Dim oPage As Page = oBrowser.Click("btnSetup")
        Assert.Equal({"Categories", "Customers", "Orders", "Products"}, oPage.Options("drpTables"))
        oPage = oBrowser.Change("chkShowPrimary", Nothing)
        Assert.Contains("EventLog", oPage.Options("drpTables"))
        oPage = oBrowser.Change("chkShowPrimary", "on")
        Assert.DoesNotContain("EventLog", oPage.Options("drpTables"))

        oBrowser.Click("Button3")
        Assert.Equal("Primary key must be included!", oBrowser.Click("btnQuery").Alerts().Single())
        oBrowser.Click("btnSelectField", Values("drpColumns", "CategoryID"))
        Assert.Equal("Must select at least 1 field besides primary key field!", oBrowser.Click("btnQuery").Alerts().Single())
        Assert.Equal("""CategoryID"" has already been selected!", oBrowser.Click("btnSelectField", Values("drpColumns", "CategoryID")).Alerts().Single())
        oPage = oBrowser.Click("btnSelectField", Values("drpColumns", "CategoryName"))
        Assert.Equal({"CategoryID", "CategoryName"}, oPage.Options("drpSelectedFields"))
        oPage = oBrowser.Click("btnQuery", Values("drpSortField", "CategoryName", "drpSelectedFields", "CategoryName",
                                                  "drpOperator", "begins with", "txtCriteria", "con"))
        Assert.Equal({"Delete", "Edit", "1", "Beverages"}, oPage.Rows("DataGrid1")(1))
        Assert.Equal({"Beverages", "Condiments", "Confections", "Dairy Products", "Seafood"}, Column(oPage, 3))

        oBrowser.Click("btnSetup")
        Assert.Equal("2 records", oBrowser.Click("btnFilter").Text("lblNumRecs"))
        Assert.Equal({"Condiments", "Confections"}, Column(oBrowser.Click("btnSetup"), 3))
        oBrowser.Click("btnSetup")
        For Each oCase In {({"ends with", "TS"}, 2), ({"contains", "ON"}, 2), ({"=", "seafood"}, 1)}
            Assert.Equal(oCase.Item2 & " records", oBrowser.Click("btnFilter", Values("drpOperator", oCase.Item1(0), "txtCriteria", oCase.Item1(1))).Text("lblNumRecs"))
        Next
        Assert.Equal("5 records", oBrowser.Change("chkNoFilter", "on").Text("lblNumRecs"))
        oBrowser.Click("btnFilter", Values("drpOperator", "begins with", "txtCriteria", "con"))
        oPage = oBrowser.Click("btnChangePageSize", Values("txtPageSize", "1"))

        Assert.Equal({"Condiments"}, Column(oPage, 3))
        Assert.Equal("2 records", oPage.Text("lblNumRecs"))
        oPage = oBrowser.Click("btnSetup")
        Assert.Equal({"Categories", "CategoryName", "begins with", "con", "CategoryName", "1"},
                     {"drpTables", "drpSelectedFields", "drpOperator", "txtCriteria", "drpSortField", "txtPageSize"}.Select(Function(s) oPage.Form()(s)))
        Assert.Equal({"CategoryID", "CategoryName"}, oPage.Options("drpSelectedFields"))
    End Sub
End Class
