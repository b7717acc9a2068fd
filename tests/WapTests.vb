Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit

<Collection("Site")>
Public Class SettingsTests

    ' System.aspx's form with the first row's values, changed by fields ("name=value").
    Private Shared Function Save(ByVal c As Client, ParamArray fields() As String) As String
        ' The defaults hold no adminpass fields, so saving them leaves the admin password
        ' unchanged.
        Dim all As New List(Of String)({"name=WAP网址导航", "url=http://127.0.0.1:8080/", "admin=admin", "nums1=10", "nums2=10", "nums3=10", _
            "adver1=3", "adver2=3", "adver3=3", "shut=0", "chk=1", "access=0", "page=关于本站", "pagebody=欢迎光临[b]本站[/b]。"})
        For Each field As String In fields
            ' A field replaces the default of the same name, so "nums3=1" removes "nums3=10" and
            ' appends itself. Save(c) alone resends the defaults, which is how the Finally blocks
            ' restore the settings.
            all.RemoveAll(Function(f) f.StartsWith(field.Split("="c)(0) & "="))
            all.Add(field)
        Next
        Return c.Post("Manager/System.aspx?act=save", all.ToArray())
    End Function

    <Fact>
    Public Sub SettingsChecksRefuseBadValues()
        Dim c As Client = Client.SignedIn()
        Assert.Contains("网站不能为空", Save(c, "name="))
        Assert.Contains("管理员不能为空", Save(c, "admin="))
        Assert.Contains("5-20", Save(c, "adminpass=abc", "adminpass1=abc"))
        Assert.Contains("两次密码必须一致", Save(c, "adminpass=abcdef", "adminpass1=abcdeg"))
        Assert.Contains("记录条数设置错误", Save(c, "nums3=0"))
        Assert.Contains("广告条数设置错误", Save(c, "adver1=0"))
        ' None of the refused saves changed the stored site name.
        Assert.Contains("value=""WAP网址导航""", c.Get("Manager/System.aspx"))
        ' A fresh client can still sign in with the old password, so neither refused password
        ' change was stored.
        Assert.Contains("登陆成功", New Client().Post("Manager/Action.aspx?Act=Login", "user=admin", "pass=wapadmin"))
    End Sub

    <Fact>
    Public Sub SavedSettingsShowInTheFormAndTheWapPages()
        Dim c As Client = Client.SignedIn()
        Try
            Assert.Contains("控制修改成功", Save(c, "name=SavedName", "nums3=1"))
            Assert.Contains("value=""SavedName""", c.Get("Manager/System.aspx"))
            Assert.Contains("title=""SavedName""", New Client(True).Get("Default.aspx"))
            c.AddSite("SizeOne")
            ' With nums3=1, the handset list shows exactly one item link.
            Assert.Equal(1, Regex.Matches(New Client(True).Get("List.aspx"), "Item.aspx").Count)
        Finally
            Save(c)
        End Try
    End Sub

    <Fact>
    Public Sub OwnPageShowsTitleAndUbbBody()
        Dim c As Client = Client.SignedIn()
        Try
            ' In the page body, the line break must become <br />, [b] a bold tag and [url=...] a
            ' link.
            Save(c, "page=OwnTitle", "pagebody=line one" & vbCrLf & "[b]bold[/b] [url=http://u.example/]link[/url]")
            Dim page As String = New Client(True).Get("Page.aspx")
            Assert.Contains("title=""OwnTitle""", page)
            Assert.Contains("line one<br /><b>bold</b> <a href=""http://u.example/"">link</a>", page)
        Finally
            Save(c)
        End Try
    End Sub

    <Fact>
    Public Sub ConfigIsLoadedFromTheDatabaseAtStart()
        Dim c As Client = Client.SignedIn()
        Try
            Save(c, "name=Restarted")
            ' The restart drops Application state, so the title can only come from the saved
            ' database row.
            SiteFixture.Restart()
            Assert.Contains("title=""Restarted""", New Client(True).Get("List.aspx"))
        Finally
            Save(c)
        End Try
    End Sub
End Class

<Collection("Site")>
Public Class WapTests

    ''' <summary>
    ''' Reads the out and in counters shown on the site's handset item page.
    ''' </summary>
    Private Shared Function Counts(ByVal id As Integer) As String
        Return Regex.Match(New Client(True).Get("Item.aspx?id=" & id), "出: \d+ 入: \d+").Value
    End Function

    <Fact>
    Public Sub HomeShowsAdsRecommendedAndLatestIncoming()
        Dim c As Client = Client.SignedIn()
        c.AddSite("HomeAd", "adv=1")
        c.AddSite("HomeRec", "cmd=1")
        Dim a As Integer = c.AddSite("HomeA")
        Dim b As Integer = c.AddSite("HomeB")
        Call New Client(True).Get("In.aspx?id=" & a)
        ' Waits past a second so the two incoming visits get distinct times, because the later
        ' HomeB must be listed before HomeA.
        Thread.Sleep(1100)
        Call New Client(True).Get("In.aspx?id=" & b)
        Dim home As String = New Client(True).Get("Default.aspx")
        Assert.Contains(">HomeAd</a>", home)
        Assert.Contains(">HomeRec</a>", home)
        Assert.Contains(">HomeA</a>", home)
        Assert.True(home.IndexOf(">HomeB</a>") < home.IndexOf(">HomeA</a>"))
        Assert.DoesNotContain("{$", home)
    End Sub

    <Fact>
    Public Sub ListPagesByTheSettings()
        Dim c As Client = Client.SignedIn()
        For i As Integer = 1 To 11
            c.AddSite("WapPage" & i.ToString("00"))
        Next
        c.Post("Manager/Post.aspx?act=save", "name=Cats & Dogs", "url=http://cd.example/", "chk=1")
        ' With the default nums3=10 and newest first, page 1 holds Cats & Dogs and WapPage11 down
        ' to WapPage03, which leaves WapPage02 and WapPage01 for page 2.
        Dim first As String = New Client(True).Get("List.aspx?page=1")
        Assert.Contains(">Cats &amp; Dogs</a>", first)
        Assert.Contains(">WapPage11</a>", first)
        Assert.DoesNotContain(">WapPage01</a>", first)
        Assert.Contains("List.aspx?page=2", first)
        Assert.Contains(">WapPage01</a>", New Client(True).Get("List.aspx?page=2"))
    End Sub

    <Fact>
    Public Sub ItemShowsTheSiteAndSendsUnknownOrMissingIdsAway()
        Dim id As Integer = Client.SignedIn().AddSite("ItemSite", "intro=About & it")
        Dim h As New Client(True)
        Dim item As String = h.Get("Item.aspx?id=" & id)
        Assert.Contains("title=""ItemSite""", item)
        Assert.Contains("http://itemsite.example/", item)
        Assert.Contains("About &amp; it", item)
        ' An unknown id redirects to the error page, while no id at all sends the client back to
        ' the list.
        h.Get("Item.aspx?id=99999")
        Assert.StartsWith("/Err.aspx?msg=", h.Location)
        h.Get("Item.aspx")
        Assert.Equal("/List.aspx", h.Location)
    End Sub

    <Fact>
    Public Sub OutCountsEachHandsetOnceAndSendsItToTheSite()
        Dim id As Integer = Client.SignedIn().AddSite("OutSite")
        Dim h As New Client(True)
        h.Get("Out.aspx?id=" & id)
        Assert.Equal("http://outsite.example/", h.Location)
        ' A second request from the same client and a request from a browser client are both not
        ' counted, and only a new handset client raises the out count to 2.
        h.Get("Out.aspx?id=" & id)
        Call New Client().Get("Out.aspx?id=" & id)
        Assert.Equal("出: 1 入: 0", Counts(id))
        Call New Client(True).Get("Out.aspx?id=" & id)
        Assert.Equal("出: 2 入: 0", Counts(id))
        h.Get("Out.aspx?id=99999")
        Assert.StartsWith("/Err.aspx?msg=", h.Location)
    End Sub

    <Fact>
    Public Sub InCountsEachHandsetOnceAndRecordsTheVisit()
        Dim c As Client = Client.SignedIn()
        Dim id As Integer = c.AddSite("InSite")
        Dim h As New Client(True)
        ' Both header values must appear in the visit log: the referer and the calling-line id.
        h.Get("In.aspx?id=" & id, "Referer:http://from.example/", "x-up-calling-line-id:8613900000000")
        Assert.Equal("/Default.aspx", h.Location)
        h.Get("In.aspx?id=" & id)
        Call New Client().Get("In.aspx?id=" & id)
        Assert.Equal("出: 0 入: 1", Counts(id))
        Call New Client(True).Get("In.aspx?id=" & id)
        Assert.Equal("出: 0 入: 2", Counts(id))
        Dim log As String = c.Get("Manager/Visit.aspx?web=" & id)
        ' Exactly two log rows match, one for each counted visit, so the repeat and browser
        ' requests left no row.
        Assert.Equal(2, Regex.Matches(log, "In.aspx\?id=" & id & "</td>").Count)
        Assert.Contains("<td>http://from.example/</td>", log)
        Assert.Contains("<td>8613900000000</td>", log)
        h.Get("In.aspx?id=99999")
        ' Unlike Out.aspx, which sends an unknown id to Err.aspx, an unknown id here redirects
        ' home.
        Assert.Equal("/Default.aspx", h.Location)
    End Sub

    <Fact>
    Public Sub VisitLogPagesByTenForItsSite()
        Dim c As Client = Client.SignedIn()
        Dim id As Integer = c.AddSite("VisitSite")
        For i As Integer = 1 To 11
            Call New Client(True).Get("In.aspx?id=" & id)
        Next
        Dim first As String = c.Get("Manager/Visit.aspx?web=" & id)
        ' Eleven separate handsets make eleven counted visits, so the first log page shows ten and
        ' page 2 shows the eleventh.
        Assert.Equal(10, Regex.Matches(first, "In.aspx\?id=" & id & "</td>").Count)
        ' The captured href is appended straight to Visit.aspx, so it must be a query string
        ' ending in page=2.
        Dim link As String = Regex.Match(first, "href=""([^""]*page=2)""").Groups(1).Value
        Assert.Equal(1, Regex.Matches(c.Get("Manager/Visit.aspx" & link), "In.aspx\?id=" & id & "</td>").Count)
    End Sub

    <Fact>
    Public Sub ErrShowsTheMessageAndTheWayBack()
        Dim h As New Client(True)
        ' The message travels escaped in the query, so $ and & must come back with & HTML-encoded,
        ' and ref must become the back link.
        Dim page As String = h.Get("Err.aspx?msg=" & Uri.EscapeDataString("costs $1 & more") & "&ref=List.aspx")
        Assert.Contains("costs $1 &amp; more", page)
        Assert.Contains("href=""List.aspx""", page)
        ' Without msg, the page falls back to its generic message.
        Assert.Contains("未知错误", h.Get("Err.aspx"))
    End Sub

    <Fact>
    Public Sub HitCounterKeepsTheRequestOfANonWindowsVisitor()
        ' A unique tag lets the test find this run's request among the files kept from earlier
        ' runs.
        Dim tag As String = Guid.NewGuid().ToString("N")
        Dim h As New Client(True)
        ' A handset agent is redirected to the counter image, and its request is kept,
        ' lower-cased, in a file under web/w.
        h.Get("index.aspx", "User-Agent:Handset/" & tag)
        Assert.Equal("/images/count.jpg", h.Location)
        ' The Windows agent's request, marked by the nt suffix on the tag, must not be kept.
        h.Get("index.aspx", "User-Agent:Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1) " & tag & "nt")
        Dim kept As String = String.Concat(Directory.GetFiles(Path.Combine(SiteFixture.Root, "web", "w")).Select(Function(f) File.ReadAllText(f)))
        Assert.Contains("user-agent: handset/" & tag, kept)
        Assert.DoesNotContain(tag & "nt", kept)
        For Each f As String In Directory.GetFiles(Path.Combine(SiteFixture.Root, "web", "w"))
            ' A bare HttpClient is used because Client.Send would fail the test on a 403, and each
            ' kept file must be refused over HTTP.
            Assert.Equal(Net.HttpStatusCode.Forbidden, New Net.Http.HttpClient().GetAsync("http://127.0.0.1:8080/w/" & Path.GetFileName(f)).Result.StatusCode)
        Next
    End Sub
End Class
