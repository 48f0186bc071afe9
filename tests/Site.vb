Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Serves a copy of the web root as a user reaches it: the SQL Server stand-in with a fresh data folder,
' fastcgi-mono-server4 and nginx, each on a free loopback port. One per test class.
Public Class Site
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "page-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Web As String = Path.Combine(Root, "web")
    Public ReadOnly Property Url As String
    Public ReadOnly Property SqlPort As Integer
    Private ReadOnly oProcesses As New List(Of Process)

    Public Sub New()
        Dim sRepo As String = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(sRepo, "src", "Main.aspx"))
            sRepo = Path.GetDirectoryName(sRepo.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim sSrc As String = Path.Combine(sRepo, "src")
        Directory.CreateDirectory(Path.Combine(Web, "bin"))
        For Each sFile As String In {"Main.aspx", "Global.asax", "web.config"}
            File.Copy(Path.Combine(sSrc, sFile), Path.Combine(Web, sFile))
        Next
        For Each sFile As String In Directory.GetFiles(Path.Combine(sSrc, "bin"))
            File.Copy(sFile, Path.Combine(Web, "bin", Path.GetFileName(sFile)))
        Next

        _SqlPort = FreePort()
        Dim oSql As Process = Start("dotnet", $"""{Path.Combine(sRepo, "stubs", "SqlServer", "bin", "SqlServer.dll")}"" --port {SqlPort} --data ""{Path.Combine(Root, "data")}""")
        Do
            Dim sLine As String = oSql.StandardOutput.ReadLine()
            If sLine Is Nothing Then Throw New Exception("The SQL Server stand-in did not start.")
            If sLine.StartsWith("listening on") Then Exit Do
        Loop
        Dim nFastCgi As Integer = FreePort(), nWeb As Integer = FreePort()
        Start("fastcgi-mono-server4", $"/applications=/:{Web} /socket=tcp:127.0.0.1:{nFastCgi}")
        File.WriteAllText(Path.Combine(Root, "nginx.conf"), File.ReadAllText(Path.Combine(sRepo, "nginx.conf")) _
            .Replace("@ROOT@", Web).Replace("@RUN@", Root).Replace("@PORT@", nWeb.ToString()).Replace("@FASTCGI_PORT@", nFastCgi.ToString()))
        Start("nginx", $"-c ""{Path.Combine(Root, "nginx.conf")}"" -p ""{Root}""")
        _Url = $"http://127.0.0.1:{nWeb}/Main.aspx"
        Dim oDeadline As Date = Date.Now.AddSeconds(90)
        Using oClient As New HttpClient
            Do
                Try
                    If oClient.GetAsync(Url).Result.StatusCode = HttpStatusCode.OK Then Exit Do
                Catch ex As AggregateException
                End Try
                If Date.Now > oDeadline Then Throw New Exception("The page was not served.")
                Threading.Thread.Sleep(300)
            Loop
        End Using
    End Sub

    ' The settings and look-up files the page writes beside itself; a test that needs a first run clears them.
    Public Sub ClearSettings()
        For Each sFile As String In Directory.GetFiles(Web)
            If Not {"Main.aspx", "Global.asax", "web.config"}.Contains(Path.GetFileName(sFile)) Then File.Delete(sFile)
        Next
    End Sub

    ' A user who connects the page to the sample database on a fresh start: the config screen, then Change DB.
    Public Function Connect(ByVal oBrowser As Browser) As Page
        ClearSettings()
        oBrowser.Open()
        Return oBrowser.Click("btnChangeDB", Values("txtServerName", "127.0.0.1," & SqlPort, "txtDatabase", "Northwind", "txtUserName", "sa", "txtPassword", ""))
    End Function

    Private Function Start(ByVal sFile As String, ByVal sArgs As String) As Process
        Dim oInfo As New ProcessStartInfo(sFile, sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Root}
        Dim oProcess As Process = Process.Start(oInfo)
        oProcesses.Add(oProcess)
        Return oProcess
    End Function

    Private Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each oProcess As Process In oProcesses
            Try
                oProcess.Kill(True)
                oProcess.WaitForExit(5000)
            Catch ex As InvalidOperationException
            End Try
        Next
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

' One browser session: its own cookies; it posts the page's form back as a browser does.
Public Class Browser
    Public ReadOnly Cookies As New CookieContainer
    Private ReadOnly oClient As HttpClient
    Private ReadOnly oSite As Site
    Public Property Last As Page

    Public Sub New(ByVal site As Site, Optional ByVal trialFrom As Browser = Nothing)
        oSite = site
        oClient = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies}) With {.Timeout = TimeSpan.FromSeconds(120)}
        If trialFrom IsNot Nothing Then
            ' A later browser session that brings the trial cookie the first one was given.
            Cookies.Add(trialFrom.Cookies.GetCookies(New Uri(site.Url))("SQLSERVER_TO_WEB"))
        End If
    End Sub

    ' A browser session that starts with a trial cookie first set on the given day.
    Public Shared Function Trial(ByVal site As Site, Optional ByVal firstVisit As Date = Nothing) As Browser
        Dim oFirst As New Browser(site)
        oFirst.Get()
        Dim oBrowser As New Browser(site, oFirst)
        If firstVisit <> Nothing Then
            oBrowser.Cookies.Add(New Cookie("SQLSERVER_TO_WEB", "Register=False&FirstVisit=" & firstVisit.ToString("M/d/yyyy") &
                "&LastVisit=" & firstVisit.ToString("M/d/yyyy"), "/", "127.0.0.1"))
        End If
        Return oBrowser
    End Function

    ' A new browser's first request only sets the trial cookie; the second one is the page a user sees.
    Public Function Open() As Page
        [Get]()
        Return [Get]()
    End Function

    Public Function [Get]() As Page
        Last = New Page(oClient.GetStringAsync(oSite.Url).Result)
        Return Last
    End Function

    ' Clicks a button (by name) or fires a postback event (link, pager, auto-postback list) with the form's values.
    Public Function Click(ByVal sName As String, Optional ByVal oValues As Dictionary(Of String, String) = Nothing,
                          Optional ByVal sArgument As String = "", Optional ByVal bEvent As Boolean = False) As Page
        Dim oForm As Dictionary(Of String, String) = Last.Form()
        If oValues IsNot Nothing Then
            For Each oPair In oValues
                If oPair.Value Is Nothing Then oForm.Remove(oPair.Key) Else oForm(oPair.Key) = oPair.Value
            Next
        End If
        If bEvent Then
            oForm("__EVENTTARGET") = sName
            oForm("__EVENTARGUMENT") = sArgument
        Else
            oForm(sName) = Last.ButtonText(sName)
        End If
        Dim oResponse = oClient.PostAsync(oSite.Url, New FormUrlEncodedContent(oForm)).Result
        Last = New Page(oResponse.Content.ReadAsStringAsync().Result)
        Return Last
    End Function

    ' Picks a value in an auto-postback list or check box, as a user's change does.
    Public Function Change(ByVal sName As String, ByVal sValue As String) As Page
        Return Click(sName, Values(sName, sValue), bEvent:=True)
    End Function

    ' Clicks the n-th link (0-based) with this text, e.g. a grid row's Edit or a pager number, with txtId set as the row's onclick sets it.
    Public Function ClickLink(ByVal sText As String, Optional ByVal nIndex As Integer = 0, Optional ByVal sId As String = Nothing) As Page
        Dim oMatch As Match = Regex.Matches(WebUtility.HtmlDecode(Last.Html), "__doPostBack\('([^']*)','([^']*)'\)""[^>]*>" & Regex.Escape(sText) & "</a>")(nIndex)
        Return Click(oMatch.Groups(1).Value, Values("txtId", sId), oMatch.Groups(2).Value, True)
    End Function
End Class

' A page as the browser received it.
Public Class Page
    Public ReadOnly Html As String

    Public Sub New(ByVal html As String)
        Me.Html = html
    End Sub

    Public Function Alerts() As List(Of String)
        Return Regex.Matches(Html, "<script>alert\('(.*?)'\)</script>").Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    Public Function Has(ByVal sControl As String) As Boolean
        Return Regex.IsMatch(Html, "id=""" & sControl & """")
    End Function

    Public Function Text(ByVal sId As String) As String
        Dim oMatch As Match = Regex.Match(Html, "<span id=""" & sId & """[^>]*>(.*?)</span>", RegexOptions.Singleline)
        Return If(oMatch.Success, WebUtility.HtmlDecode(oMatch.Groups(1).Value), Nothing)
    End Function

    Public Function ButtonText(ByVal sName As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(Html, "<input[^>]*name=""" & Regex.Escape(sName) & """[^>]*value=""([^""]*)""").Groups(1).Value)
    End Function

    Public Function Options(ByVal sName As String) As List(Of String)
        Dim sSelect As String = Regex.Match(Html, "<select[^>]*name=""" & Regex.Escape(sName) & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(sSelect, "<option[^>]*>(.*?)</option>").Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList()
    End Function

    ' The rows of a grid, each as its cells' text (pager row included).
    Public Function Rows(ByVal sGrid As String) As List(Of List(Of String))
        Dim sTable As String = Regex.Match(Html, "<table[^>]*id=""" & sGrid & """.*?</table>", RegexOptions.Singleline).Value
        Return Regex.Matches(sTable, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Select(
            Function(r) Regex.Matches(r.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).Select(
                Function(c) WebUtility.HtmlDecode(Regex.Replace(c.Groups(1).Value, "<[^>]+>", "")).Trim()).ToList()).ToList()
    End Function

    ' The values the form posts: hidden and text inputs, checked boxes, selected options, text areas.
    Public Function Form() As Dictionary(Of String, String)
        Dim oForm As New Dictionary(Of String, String)
        For Each oInput As Match In Regex.Matches(Html, "<input([^>]*)>")
            Dim sAttrs As String = oInput.Groups(1).Value
            Dim sName As String = Attr(sAttrs, "name"), sType As String = If(Attr(sAttrs, "type"), "text")
            If sName Is Nothing OrElse sType = "submit" OrElse sAttrs.Contains("disabled=") Then Continue For
            If sType = "checkbox" Then
                If sAttrs.Contains("checked") Then oForm(sName) = "on"
            Else
                oForm(sName) = If(Attr(sAttrs, "value"), "")
            End If
        Next
        For Each oSelect As Match In Regex.Matches(Html, "<select[^>]*name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim oOptions = Regex.Matches(oSelect.Groups(2).Value, "<option([^>]*)>")
            Dim oChosen = oOptions.FirstOrDefault(Function(o) o.Groups(1).Value.Contains("selected"))
            If oChosen Is Nothing Then oChosen = oOptions.FirstOrDefault()
            If oChosen IsNot Nothing Then oForm(oSelect.Groups(1).Value) = Attr(oChosen.Groups(1).Value, "value")
        Next
        For Each oArea As Match In Regex.Matches(Html, "<textarea[^>]*name=""([^""]*)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            oForm(oArea.Groups(1).Value) = WebUtility.HtmlDecode(oArea.Groups(2).Value).TrimStart(ChrW(10), ChrW(13))
        Next
        Return oForm
    End Function

    Private Shared Function Attr(ByVal sAttrs As String, ByVal sName As String) As String
        Dim oMatch As Match = Regex.Match(sAttrs, "\b" & sName & "=""([^""]*)""")
        Return If(oMatch.Success, WebUtility.HtmlDecode(oMatch.Groups(1).Value), Nothing)
    End Function
End Class

Public Module FormValues
    ' Form values as name, value pairs; a Nothing value leaves the field out of the post.
    Public Function Values(ByVal ParamArray sPairs As String()) As Dictionary(Of String, String)
        Dim oValues As New Dictionary(Of String, String)
        For i As Integer = 0 To sPairs.Length - 1 Step 2
            oValues(sPairs(i)) = sPairs(i + 1)
        Next
        Return oValues
    End Function
End Module
