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

    <Fact>
    Public Sub ConnectReadsTablesWritesSettingsAndShowsTheFirstTable()
        Dim oPage As Page = oSite.Connect(oBrowser)
        File.WriteAllText("/tmp/t1.html", oPage.Html)
        Assert.Empty(oPage.Alerts())
        Assert.Equal("Table Mode [Categories]", oPage.Text("lblMode"))
        Assert.Equal("5 records", oPage.Text("lblNumRecs"))
        Assert.Equal({"Delete", "Edit", "1", "Beverages", "Soft drinks, coffees, teas, beers, and ales"}, oPage.Rows("DataGrid1")(1))
        Dim sConfig As String() = File.ReadAllLines(Path.Combine(oSite.Web, "MobileWebDB_SQLServer.cfg"))
        Assert.Equal({"TABLE_MODE", "127.0.0.1," & oSite.SqlPort, "Northwind", "sa", ""}, sConfig.Take(5))
        Assert.Equal({"CategoryID", "CategoryName", "Description"}, File.ReadAllLines(Path.Combine(oSite.Web, "Categories.dat")))
    End Sub
End Class
