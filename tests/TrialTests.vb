Imports Xunit

' T0: the trial check in front of every job (no Server.dat).
Public Class TrialTests
    Implements IClassFixture(Of Site)

    Private ReadOnly oSite As Site

    Public Sub New(ByVal site As Site)
        oSite = site
        ' xUnit builds a new instance for each Fact, so stored settings are cleared before every
        ' test while the Site fixture is shared.
        oSite.ClearSettings()
    End Sub

    <Fact>
    Public Sub NewBrowserFirstOnlyGetsTheCookieThenTheConfigScreen()
        Dim oBrowser As New Browser(oSite)
        Dim oFirst As Page = oBrowser.Get()
        Assert.Empty(oFirst.Alerts())
        Assert.False(oFirst.Has("pnlDBConnect"))
        ' The first request only sets the SQLSERVER_TO_WEB cookie, with no alert and no connect
        ' panel.
        Assert.NotNull(oBrowser.Cookies.GetCookies(New Uri(oSite.Url))("SQLSERVER_TO_WEB"))

        ' The same Browser sends that cookie back, so this second request reaches the
        ' configuration screen.
        Dim oSecond As Page = oBrowser.Get()
        Assert.Contains("Please specify server name, datbase, user name, and password", oSecond.Alerts().Single())
        Assert.True(oSecond.Has("pnlDBConnect"))
    End Sub

    <Fact>
    Public Sub LaterSessionWithinThirtyDaysIsToldTheDaysLeft()
        Dim oPage As Page = Browser.Trial(oSite, Date.Today.AddDays(-10)).Get()
        ' A trial dated 10 days back leaves 30 - 10 = 20 days.
        Assert.Equal("20 days remained!", oPage.Alerts()(0))
        Assert.True(oPage.Has("pnlDBConnect"))
    End Sub

    <Fact>
    Public Sub ExpiredTrialDoesNothingOnAnyRequest()
        ' At 31 days the 30-day window is past, and both requests are checked to show the expiry
        ' holds on repeat visits.
        Dim oBrowser As Browser = Browser.Trial(oSite, Date.Today.AddDays(-31))
        For Each oPage As Page In {oBrowser.Get(), oBrowser.Get()}
            Assert.Empty(oPage.Alerts())
            Assert.False(oPage.Has("pnlDBConnect"))
        Next
    End Sub
End Class
