Imports System.Text.RegularExpressions
Imports Xunit

<Collection("Site")>
Public Class SignInTests

    ''' <summary>
    ''' The login form must post to Action.aspx?Act=Login with fields named user and pass, because
    ''' every other test signs in by posting exactly those names through Client.Post.
    ''' </summary>
    <Fact>
    Public Sub LoginPagePostsUserAndPass()
        Dim body As String = New Client().Get("Manager/index.aspx")
        Assert.Contains("action=""Action.aspx?Act=Login""", body)
        Assert.Contains("name=""user""", body)
        Assert.Contains("name=""pass""", body)
    End Sub

    <Fact>
    Public Sub SignInOpensTheFrameAndTheMenu()
        ' After signing in, checks that the password text is absent from every cookie the
        ' container would send to /Manager/. It then checks that the frame page links the menu,
        ' and that the menu links both Post.aspx and sign-out.
        Dim c As Client = Client.SignedIn()
        Assert.DoesNotContain("wapadmin", c.Cookies.GetCookieHeader(New Uri("http://127.0.0.1:8080/Manager/")))
        Assert.Contains("Menu.aspx", c.Get("Manager/admin.aspx"))
        Dim menu As String = c.Get("Manager/Menu.aspx")
        Assert.Contains("Post.aspx", menu)
        Assert.Contains("Act=Logout", menu)
    End Sub

    <Fact>
    Public Sub SignInRefusesEmptyFieldsAndAWrongPair()
        Dim c As New Client()
        ' Both refusals come back as page bodies with a success status, since Client.Send fails
        ' the test on an error status that has no redirect.
        Assert.Contains("不能为空", c.Post("Manager/Action.aspx?Act=Login", "user=admin", "pass="))
        Assert.Contains("不存在", c.Post("Manager/Action.aspx?Act=Login", "user=admin", "pass=wrong"))
        ' A refused sign-in leaves the client unauthenticated, so an admin page answers with a
        ' redirect to the login page instead of content.
        c.Get("Manager/Web.aspx")
        Assert.Equal("/Manager/index.aspx", c.Location)
    End Sub

    <Fact>
    Public Sub AdminPagesRefuseBeforeSignInAndAfterSignOut()
        Dim c As New Client()
        c.Get("Manager/Menu.aspx")
        Assert.Equal("/Manager/index.aspx", c.Location)
        c = Client.SignedIn()
        c.Get("Manager/System.aspx")
        ' Send resets Location on every response, so Nothing here means the signed-in client got
        ' System.aspx itself rather than a redirect.
        Assert.Null(c.Location)
        Assert.Contains("退出登陆成功", c.Get("Manager/Action.aspx?Act=Logout"))
        ' After sign-out the same cookie container no longer opens admin pages.
        c.Get("Manager/System.aspx")
        Assert.Equal("/Manager/index.aspx", c.Location)
    End Sub

    <Fact>
    Public Sub SignInStopsAfterOneHundredTries()
        ' The refusal counter lives in Application state, so the Finally restarts the site.
        ' Without the restart, the shared fixture would keep refusing the admin, and every later
        ' test in the collection that signs in would fail.
        Try
            Dim c As New Client()
            ' The 101 successful sign-ins first show that successes do not count toward the limit.
            ' Only after 100 wrong passwords is even the right password refused.
            For i As Integer = 1 To 101
                Assert.Contains("登陆成功", c.Post("Manager/Action.aspx?Act=Login", "user=admin", "pass=wapadmin"))
            Next
            For i As Integer = 1 To 100
                c.Post("Manager/Action.aspx?Act=Login", "user=admin", "pass=wrong")
            Next
            Dim body As String = c.Post("Manager/Action.aspx?Act=Login", "user=admin", "pass=wapadmin")
            Assert.Contains("超过登陆次数限制", body)
            Assert.DoesNotContain("登陆成功", body)
        Finally
            SiteFixture.Restart()
        End Try
    End Sub
End Class

<Collection("Site")>
Public Class SiteListTests

    <Fact>
    Public Sub ListFiltersByKind()
        Dim c As Client = Client.SignedIn()
        ' Each site differs from AddSite's defaults in one field (cmd, chk or adv), while FiltList
        ' keeps the defaults only.
        c.AddSite("FiltCmd", "cmd=1")
        c.AddSite("FiltNew", "chk=0")
        c.AddSite("FiltAd", "adv=1")
        c.AddSite("FiltList")
        ' The pattern needs the name cell to be followed by a short-name cell that starts with
        ' Filt. AddSite makes the short name equal to the name, so sites left in the shared
        ' database by other tests are ignored.
        Dim shown = Function(web As Integer) Regex.Matches(c.Get("Manager/Web.aspx?Web=" & web), "<td>(Filt\w+)</td><td>Filt").Select(Function(m) m.Groups(1).Value).ToArray()
        ' Web=0 lists all four, newest first. Web=1 picks the cmd=1 site, Web=3 the chk=0 site and
        ' Web=4 the adv=1 site, while Web=2 and Web=5 both show only the plain FiltList.
        Assert.Equal({"FiltList", "FiltAd", "FiltNew", "FiltCmd"}, shown(0))
        Assert.Equal({"FiltCmd"}, shown(1))
        Assert.Equal({"FiltList"}, shown(2))
        Assert.Equal({"FiltNew"}, shown(3))
        Assert.Equal({"FiltAd"}, shown(4))
        Assert.Equal({"FiltList"}, shown(5))
    End Sub

    <Fact>
    Public Sub ListPagesByTwenty()
        Dim c As Client = Client.SignedIn()
        For i As Integer = 1 To 21
            c.AddSite("AdmPage" & i.ToString("00"))
        Next
        ' At twenty per page and newest first, AdmPage02 through AdmPage21 fill page 1. Sites
        ' added earlier are older and sites added later only push AdmPage01 further down, so it
        ' cannot be on page 1.
        Dim first As String = c.Get("Manager/Web.aspx?Web=0&page=1")
        Assert.Contains("<td>AdmPage21</td>", first)
        Assert.DoesNotContain("<td>AdmPage01</td>", first)
        Assert.Contains("?Web=0&page=2", first)
        Assert.Contains("<td>AdmPage01</td>", c.Get("Manager/Web.aspx?Web=0&page=2"))
    End Sub

    <Fact>
    Public Sub ApproveTogglesApproval()
        Dim c As Client = Client.SignedIn()
        ' AddSite posts chk=1, so the site starts approved, and the first toggle withdraws
        ' approval and moves it into the Web=3 list.
        Dim id As Integer = c.AddSite("Toggle")
        Assert.Contains("取消审核成功", c.Get("Manager/Web.aspx?act=save&id=" & id))
        Assert.Contains("<td>Toggle</td>", c.Get("Manager/Web.aspx?Web=3"))
        Assert.Contains("审核成功", c.Get("Manager/Web.aspx?act=save&id=" & id))
        Assert.DoesNotContain("<td>Toggle</td>", c.Get("Manager/Web.aspx?Web=3"))
    End Sub

    <Fact>
    Public Sub DeleteOneSiteRefusesIdZero()
        Dim c As Client = Client.SignedIn()
        Dim id As Integer = c.AddSite("DeleteOne")
        ' The id=0 request is refused with a parameter error and deletes nothing, which the next
        ' line confirms by finding the site still listed.
        Assert.Contains("参数错误", c.Get("Manager/Web.aspx?act=dele&id=0"))
        Assert.Contains("<td>DeleteOne</td>", c.Get("Manager/Web.aspx"))
        c.Get("Manager/Web.aspx?act=dele&id=" & id)
        Assert.DoesNotContain("<td>DeleteOne</td>", c.Get("Manager/Web.aspx"))
    End Sub

    <Fact>
    Public Sub ReorderCheckedSitesRefusesNoneChecked()
        Dim c As Client = Client.SignedIn()
        Dim a As Integer = c.AddSite("OrderA")
        Dim b As Integer = c.AddSite("OrderB")
        ' An order value sent without any id field is refused, because only checked ids have their
        ' ord_ fields applied.
        Assert.Contains("请选择", c.Post("Manager/Web.aspx?act=oact&oact=recom", "ord_" & a & "=7"))
        ' Checked rows are sent as repeated id fields, and each row's order goes in a field named
        ' ord_ followed by its id.
        Assert.Contains("排序更新成功", c.Post("Manager/Web.aspx?act=oact&oact=recom", "id=" & a, "id=" & b, "ord_" & a & "=-7", "ord_" & b & "=-6"))
        Dim list As String = c.Get("Manager/Web.aspx")
        Assert.Contains("name=""ord_" & a & """ value=""-7""", list)
        ' OrderB was added later and would otherwise be listed first, but the smaller order value
        ' -7 puts OrderA ahead of it.
        Assert.True(list.IndexOf("<td>OrderA</td>") < list.IndexOf("<td>OrderB</td>"))
        ' Resets both orders to 0 so these two sites stop sorting ahead of the sites that later
        ' tests add and look for.
        c.Post("Manager/Web.aspx?act=oact&oact=recom", "id=" & a, "id=" & b, "ord_" & a & "=0", "ord_" & b & "=0")
    End Sub

    <Fact>
    Public Sub DeleteCheckedSites()
        Dim c As Client = Client.SignedIn()
        Dim a As Integer = c.AddSite("CheckedA")
        Dim b As Integer = c.AddSite("CheckedB")
        c.AddSite("CheckedKeep")
        ' Only the two checked ids are deleted, and CheckedKeep shows that unchecked rows survive.
        Assert.Contains("批量删除成功", c.Post("Manager/Web.aspx?act=oact&oact=dele", "id=" & a, "id=" & b))
        Dim list As String = c.Get("Manager/Web.aspx")
        Assert.DoesNotContain("<td>CheckedA</td>", list)
        Assert.DoesNotContain("<td>CheckedB</td>", list)
        Assert.Contains("<td>CheckedKeep</td>", list)
    End Sub
End Class

<Collection("Site")>
Public Class PostTests

    <Fact>
    Public Sub AddSiteRefusesEmptyUrlOrName()
        Dim c As Client = Client.SignedIn()
        ' A leftover {$ marker would mean a template placeholder went unreplaced on the add form.
        Assert.DoesNotContain("{$", c.Get("Manager/Post.aspx"))
        Assert.Contains("网址不能为空", c.Post("Manager/Post.aspx?act=save", "name=NoUrl", "url="))
        Assert.Contains("网址名称不能为空", c.Post("Manager/Post.aspx?act=save", "name=", "url=http://x.example/"))
        ' Neither refused post stored a site.
        Assert.DoesNotContain("NoUrl", c.Get("Manager/Web.aspx"))
        Assert.True(c.AddSite("Added", "intro=hello") > 0)
        ' FormUrlEncodedContent percent-encodes the ampersand, so the server receives the literal
        ' name and the list must HTML-encode it. AddSite is not used here because IdOf's pattern
        ' would look for the raw ampersand.
        c.Post("Manager/Post.aspx?act=save", "name=Tom & Jerry", "url=http://tj.example/", "chk=1")
        Assert.Contains("<td>Tom &amp; Jerry</td>", c.Get("Manager/Web.aspx"))
    End Sub

    <Fact>
    Public Sub EditShowsTheSiteAndRefusesAnUnknownId()
        Dim c As Client = Client.SignedIn()
        Dim id As Integer = c.AddSite("EditMe", "qq=12345", "mobi=139 & 138")
        Dim form As String = c.Get("Manager/Post.aspx?id=" & id)
        Assert.Contains("value=""EditMe""", form)
        Assert.Contains("value=""12345""", form)
        ' The ampersand in the stored mobile value must be HTML-encoded inside the value
        ' attribute, just as the one in the form's action URL is.
        Assert.Contains("value=""139 &amp; 138""", form)
        Assert.Contains("Post.aspx?act=save&amp;id=" & id, form)
        Assert.Contains("网站修改成功", c.Post("Manager/Post.aspx?act=save&id=" & id, "name=Edited", "url=http://edited.example/", "chk=1"))
        ' The edit keeps the row's id rather than adding a new site.
        Assert.Equal(id, c.IdOf("Edited"))
        ' This check relies on no site in the test database reaching id 99999.
        Assert.Contains("网址不存在", c.Get("Manager/Post.aspx?id=99999"))
    End Sub
End Class
