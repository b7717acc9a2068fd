Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Renders the paged WML list of sites after a randomly ordered block of advertised links. Listed
''' rows are those with chk 1, cmd 0 and adv 0, newest id first. The page number comes from the page
''' query value and is clamped to the valid range before the query is built.
''' </summary>
Public Class List
    Inherits ClsBase
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim Skin As String = Utils.FileRead("Template/List.wml")
        Using Conn As New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
            Dim Dr As SqlDataReader
            Dim Dt As DataTable
            Dim Size As Int16
            Dim PageIndex As Int32
            Dim PageCount As Int32
            Dim PageSize As Integer
            Dim RecordCount As Integer
            Dim SqlText As String
            Dim links As String = ""
            Dim Count As Int16 = Utils.GetNum(CStr(ConfigDt.Rows(0)("adver")), 1)
            ' NEWID() shuffles the advertised rows, so each request can show a different
            ' selection.
            Dr = SQLHelper.ExecuteReader(Conn, CommandType.Text, "SELECT TOP (" & Count.ToString & ") [id],[name] FROM tblWeb WHERE [adv] = 1 AND [chk] = 1 ORDER BY NEWID()")
            If Dr.HasRows Then
                While Dr.Read
                    links &= "*<a href=""Out.aspx?id=" & Dr(0).ToString() & """>" & Server.HtmlEncode(Dr(1).ToString()) & "</a><br />"
                End While
                Skin = Utils.GetTag(Skin, "ADV", links)
            Else
                Skin = Utils.GetTag(Skin, "ADV", "")
            End If
            Dr.Close()
            Size = Utils.GetNum(CStr(ConfigDt.Rows(0)("nums")), 2) '每页显示文章数目
            RecordCount = SQLHelper.ExecuteScalar(Conn, CommandType.Text, "SELECT COUNT(*) FROM [tblWeb] WHERE [chk] = 1 AND [cmd] = 0 AND [adv] = 0") '总的文章数目
            PageIndex = Utils.ToInt(Utils.GetQ("page")) '当前页数
            PageSize = Size  '每一页的文章数量
            ' With 23 records and 10 per page, 23 / 10 is 2.3, so there are 3 pages. With no
            ' records PageCount is 0, and the clamp below leaves PageIndex at 0.
            PageCount = CInt(Math.Ceiling(RecordCount / PageSize)) '总页数
            If PageIndex <= 0 Then PageIndex = 1
            If PageIndex > PageCount Then PageIndex = PageCount
            SqlText = ""
            If (PageIndex = 1) Then
                SqlText = "SELECT TOP " & PageSize.ToString & " [id],[name] FROM [tblWeb] WHERE [chk] = 1 AND [cmd] = 0 AND [adv] = 0 ORDER BY [id] DESC"
            Else
                ' Later pages take the oldest RecordCount - PageSize*(PageIndex-1) rows in
                ' ascending order, then the top PageSize of those in descending order. For 23
                ' records, page 2 takes the 13 lowest ids and shows the highest 10 of them; page 3
                ' takes 3 rows and shows all of them.
                SqlText = "SELECT TOP " & PageSize.ToString & " * FROM (SELECT TOP (" & (RecordCount - PageSize * (PageIndex - 1)).ToString & ") [id],[name] FROM [tblWeb] WHERE [chk] = 1 AND [cmd] = 0 AND [adv] = 0 ORDER BY [id]) AS T ORDER BY T.id DESC"
            End If
            Dt = SQLHelper.ExecuteDataTable(Conn, CommandType.Text, SqlText)
            If Dt.Rows.Count = 0 Then
                Skin = Utils.GetTag(Skin, "List", "没有记录<br />")
                Skin = Utils.GetTag(Skin, "Page", "")
            Else
                links = ""
                For i As Integer = 0 To Dt.Rows.Count - 1
                    ' Numbering restarts at 1 on each page. The name links through Out.aspx so the
                    ' click is counted, and 详 opens the Item.aspx detail card.
                    links += (i + 1).ToString & ".<a href=""Out.aspx?id=" & Dt.Rows(i)(0).ToString() & """>" & Server.HtmlEncode(Dt.Rows(i)(1).ToString()) & "</a> [<a href=""Item.aspx?id=" & Dt.Rows(i)(0).ToString() & """>详</a>]<br />"
                Next
                Skin = Utils.GetTag(Skin, "List", links)
                Skin = Utils.GetTag(Skin, "Page", SQLHelper.WapPaging(RecordCount, PageSize, PageIndex, "List.aspx?page="))
            End If
            Dt.Dispose()
        End Using
        Skin = Utils.GetTag(Skin, "SiteName", ConfigDt.Rows(0)("name").ToString())
        Skin = Utils.GetTag(Skin, "SiteUrl", ConfigDt.Rows(0)("url").ToString())
        Skin = Utils.GetTag(Skin, "Now", Now().ToString("M-d h:m"))
        Utils.Echo(Skin)
        ConfigDt.Dispose()
    End Sub
End Class
