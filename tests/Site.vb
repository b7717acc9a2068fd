Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

' Starts the site as the README does (start.sh) on a fresh database, and stops it after the tests.
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Walks up from the test output directory until it finds start.sh. The HitCounter test also
    ''' reads files under Root.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)
    ''' <summary>
    ''' A fresh temp path is made per test run and handed to every start.sh call through RUN_DIR, so
    ''' every start and stop in the run passes the same value.
    ''' </summary>
    Private Shared ReadOnly RunDir As String = Path.Combine(Path.GetTempPath(), "wapdir-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' xUnit calls this once for the whole collection, and an empty argument starts the site.
        Script("")
    End Sub

    ''' <summary>
    ''' For example, "/repo/tests/bin/out/" trims to "/repo/tests/bin/out", whose directory is
    ''' "/repo/tests/bin", so each pass climbs one level. Past the filesystem root GetDirectoryName
    ''' returns Nothing and Path.Combine throws, so a missing start.sh fails instead of looping.
    ''' </summary>
    Private Shared Function FindRoot(ByVal dir As String) As String
        While Not File.Exists(Path.Combine(dir, "start.sh"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        End While
        Return dir
    End Function

    Private Shared Sub Script(ByVal arg As String)
        Dim info As New ProcessStartInfo("bash", "start.sh " & arg)
        info.WorkingDirectory = Root
        info.Environment("RUN_DIR") = RunDir
        ' Blocks until the script exits, and a nonzero exit code throws, which fails fixture
        ' construction or the calling test.
        Using proc As Process = Process.Start(info)
            proc.WaitForExit()
            If proc.ExitCode <> 0 Then Throw New Exception("start.sh " & arg & " failed")
        End Using
    End Sub

    ' A new application: Application state is gone, the database stays.
    Public Shared Sub Restart()
        Script("stop")
        Script("")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Script("stop")
    End Sub
End Class

''' <summary>
''' xUnit gives every class marked Collection("Site") this single SiteFixture and runs those classes
''' one at a time. The tests rely on this because sign-in limits, settings and restarts affect the
''' whole site.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

' A browser, or a handset (a WAP Accept header), that keeps its cookies and follows no redirect.
Public Class Client
    Private ReadOnly Http As HttpClient
    Public ReadOnly Cookies As New CookieContainer()
    Public Location As String

    Public Sub New(Optional ByVal handset As Boolean = False)
        Dim handler As New HttpClientHandler()
        ' Redirects are not followed, so Send can record each response's Location for the tests to
        ' check.
        handler.AllowAutoRedirect = False
        ' The container is public so tests can inspect the cookies the site set.
        handler.CookieContainer = Cookies
        Http = New HttpClient(handler)
        Http.BaseAddress = New Uri("http://127.0.0.1:8080/")
        ' The WAP Accept header is the only difference between a handset client and a browser
        ' client.
        If handset Then Http.DefaultRequestHeaders.TryAddWithoutValidation("Accept", "text/vnd.wap.wml, */*")
    End Sub

    Public Shared Function SignedIn() As Client
        Dim c As New Client()
        Assert.Contains("登陆成功", c.Post("Manager/Action.aspx?Act=Login", "user=admin", "pass=wapadmin"))
        Return c
    End Function

    Public Function Send(ByVal request As HttpRequestMessage) As String
        Dim response As HttpResponseMessage = Http.Send(request)
        ' Location is reset on every response, so it never carries over from an earlier request.
        Location = If(response.Headers.Location Is Nothing, Nothing, response.Headers.Location.OriginalString)
        Dim body As String = response.Content.ReadAsStringAsync().Result
        ' Any non-success status fails the test, with the body as the message, unless the response
        ' redirects; a 302 therefore passes.
        Assert.True(response.IsSuccessStatusCode OrElse Location IsNot Nothing, body)
        Return body
    End Function

    Public Function [Get](ByVal url As String, ParamArray headers() As String) As String
        Dim request As New HttpRequestMessage(HttpMethod.Get, url)
        For Each header As String In headers
            request.Headers.TryAddWithoutValidation(header.Split(":"c)(0), header.Substring(header.IndexOf(":"c) + 1))
        Next
        Return Send(request)
    End Function

    ' fields as "name=value"
    Public Function Post(ByVal url As String, ParamArray fields() As String) As String
        Dim request As New HttpRequestMessage(HttpMethod.Post, url)
        ' The name ends at the first equals sign, and everything after it, further equals signs
        ' included, is the value.
        request.Content = New FormUrlEncodedContent(fields.Select(Function(f) New KeyValuePair(Of String, String)(f.Split("="c)(0), f.Substring(f.IndexOf("="c) + 1))))
        Return Send(request)
    End Function

    ' Adds an approved site through Post.aspx and gives its id from the admin list.
    Public Function AddSite(ByVal name As String, ParamArray fields() As String) As Integer
        Dim all As New List(Of String)({"name=" & name, "short=" & name, "url=http://" & name.ToLower() & ".example/", "chk=1"})
        all.AddRange(fields)
        Assert.Contains("网站添加成功", Post("Manager/Post.aspx?act=save", all.ToArray()))
        Return IdOf(name)
    End Function

    Public Function IdOf(ByVal name As String) As Integer
        ' Reads only the first page of the admin list and inserts the name into the pattern
        ' unescaped. If no row matches, the group is empty and CInt throws.
        Return CInt(Regex.Match([Get]("Manager/Web.aspx"), "<td>(\d+)</td><td>" & name & "</td>").Groups(1).Value)
    End Function
End Class
