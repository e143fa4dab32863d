''' <summary>
''' The jobs of ~/hosts/gatewayerrors/connectionissue.aspx, spoken to over HTTP as a browser does.
''' </summary>
<Collection("Site")>
Public Class PageTests
    Private Const PagePath As String = "hosts/gatewayerrors/connectionissue.aspx"
    Private ReadOnly Site As SiteFixture

    ''' <summary>
    ''' One SiteFixture is shared by every test in the "Site" collection, so the error log and the
    ''' key file carry over between tests. Each test therefore counts log entries before it acts and
    ''' does not assume an empty log.
    ''' </summary>
    Public Sub New(Site As SiteFixture)
        Me.Site = Site
    End Sub

    <Fact>
    Public Async Function Get_ShowsThePageWithTheSslTestLinkToTheGateway() As Task
        ' "%20" decodes to a space, so the page receives Error = "Connection refused".
        Dim Response = Await Site.NewClient().GetAsync(PagePath & "?Error=Connection%20refused")
        Dim Html As String = Await Response.Content.ReadAsStringAsync()
        Assert.Equal(HttpStatusCode.OK, Response.StatusCode)
        Assert.Contains("Web Proxy Gateway Connection Issue", Html)
        ' The expected link is built from the GatewayURL constant, which the fixture writes into
        ' web.config as the GatewayURL appSetting that Session_Start copies into the session.
        Assert.Contains("href=""https://" & SiteFixture.GatewayURL & "/ssltest.html"">Gateway SSL Certificate Test</a>", Html)
    End Function

    <Fact>
    Public Async Function Get_RecordsOneEntryForTheErrorConsole() As Task
        Dim Before As Integer = Site.LogEntries().Length
        Await Site.NewClient().GetAsync(PagePath & "?Error=Connection%20refused")
        ' Skip(Before).Single() fails unless this one request appended exactly one line. Splitting
        ' that line on tabs gives the time, title, type and message.
        Dim Fields As String() = Site.LogEntries().Skip(Before).Single().Split(vbTab)
        Assert.Equal(4, Fields.Length)
        ' ParseExact throws unless the first field is in round-trip "o" format, and that exception
        ' fails the test.
        DateTimeOffset.ParseExact(Fields(0), "o", Globalization.CultureInfo.InvariantCulture)
        Assert.Equal({"General Error", "Error", "Remote Session Launcher Browser Based Gateway Error. Error = Connection refused"}, Fields.Skip(1))

        ' Without the Error parameter the message ends in "Error = ".
        Await Site.NewClient().GetAsync(PagePath)
        ' Before + 1 skips the first request's entry, so Single requires the second request to add
        ' exactly one line.
        Assert.EndsWith(vbTab & "Remote Session Launcher Browser Based Gateway Error. Error = ", Site.LogEntries().Skip(Before + 1).Single())
    End Function

    <Fact>
    Public Async Function Get_WithMarkupInTheQueryString_IsRejectedAndRecordsNothing() As Task
        Dim Before As Integer = Site.LogEntries().Length
        ' "%3Cscript%3E" decodes to "<script>", which ASP.NET request validation rejects with a
        ' 500. The test expects nothing to be logged.
        Dim Response = Await Site.NewClient().GetAsync(PagePath & "?Error=%3Cscript%3E")
        Assert.Equal(HttpStatusCode.InternalServerError, Response.StatusCode)
        Assert.Contains("potentially dangerous Request.QueryString value", Await Response.Content.ReadAsStringAsync())
        Assert.Equal(Before, Site.LogEntries().Length)
    End Function

    <Fact>
    Public Async Function PostBack_RendersThePageAgainAndRecordsNothing() As Task
        Dim Client = Site.NewClient()
        Dim Html As String = Await Client.GetStringAsync(PagePath & "?Error=x")
        ' The view state is scraped from the first response so that the POST is a postback of the
        ' same page. Reusing the same client keeps the session cookie.
        Dim ViewState As String = Text.RegularExpressions.Regex.Match(Html, "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value
        Dim Before As Integer = Site.LogEntries().Length
        Dim Response = Await Client.PostAsync(PagePath & "?Error=x", New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"__VIEWSTATE", ViewState}}))
        Assert.Equal(HttpStatusCode.OK, Response.StatusCode)
        Assert.Contains("Gateway SSL Certificate Test", Await Response.Content.ReadAsStringAsync())
        Assert.Equal(Before, Site.LogEntries().Length)
    End Function

    <Fact>
    Public Async Function Get_WithTheCookieOfAnExpiredSession_IsRefusedAndRecordsNothing() As Task
        Dim Cookies As New CookieContainer()
        ' This session ID was never issued by the server, so the session is new even though the
        ' cookie is present. That is the case QuerySessionStatus refuses. The cookie name must
        ' match sessionState's CookieName.
        Cookies.Add(Site.BaseAddress, New Cookie("ASP.NET_SessionId", "0123456789ABCDEF01234567"))
        Dim Before As Integer = Site.LogEntries().Length
        Dim Response = Await Site.NewClient(Cookies).GetAsync(PagePath & "?Error=x")
        Dim Html As String = Await Response.Content.ReadAsStringAsync()
        Assert.Equal(HttpStatusCode.InternalServerError, Response.StatusCode)
        Assert.Contains("session has expired", Html)
        Assert.DoesNotContain("Gateway SSL Certificate Test", Html)
        Assert.Equal(Before, Site.LogEntries().Length)
    End Function

    <Fact>
    Public Async Function Get_DeletesTheSessionsPrivateKeyFile() As Task
        ' KeyFile is the path given as the KeyFileName appSetting. The request is expected to
        ' remove it.
        File.WriteAllText(Site.KeyFile, "key")
        Await Site.NewClient().GetAsync(PagePath)
        Assert.False(File.Exists(Site.KeyFile))
    End Function

    <Fact>
    Public Async Function Get_CopiesSslTestIntoAnExistingRecordingFolderOnly() As Task
        ' The RecordingFolder appSetting holds only "recordings". This test expects the folder
        ' under hosts/gateway, beside the html folder that holds ssltest.html.
        Dim Copy As String = Path.Combine(Site.RecordingFolder, "ssltest.html")

        ' A recording folder that doesn't exist is not made.
        Assert.Equal(HttpStatusCode.OK, (Await Site.NewClient().GetAsync(PagePath)).StatusCode)
        Assert.False(Directory.Exists(Site.RecordingFolder))

        Directory.CreateDirectory(Site.RecordingFolder)
        Await Site.NewClient().GetAsync(PagePath)
        ' Comparing bytes proves the copy is exact.
        Assert.Equal(File.ReadAllBytes(Path.Combine(Site.Root, "hosts", "gateway", "html", "ssltest.html")), File.ReadAllBytes(Copy))

        ' A copy already there is left as it is.
        File.WriteAllText(Copy, "kept")
        Await Site.NewClient().GetAsync(PagePath)
        ' An existing copy must not be overwritten.
        Assert.Equal("kept", File.ReadAllText(Copy))
    End Function
End Class
