Option Strict On
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Public Class Manager_Visit
    Inherits admin

    ''' <summary>
    ''' Lists visit records for the site id in the web query parameter, ten per page and newest
    ''' first, repeating the Item block of Visit.html once per row.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim webid As Integer = Utils.ToInt(Utils.GetQ("web"))
        Dim body As String = Utils.FileRead("../Manager/Template/Visit.html")
        Dim item As String = Utils.StrSub(body, "<!--Item", "Item-->")
        ' A missing or zero page number falls back to the first page.
        Dim page As Integer = Utils.ToInt(Utils.GetQ("page"))
        If page = 0 Then
            page = 1
        End If
        Using objConnection As New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
            Dim dv As DataTable
            Dim cmdText As String
            ' webid passes through Utils.ToInt, so only an integer enters the SQL text. All
            ' matching rows are loaded and the page is cut out in memory.
            cmdText = "SELECT id, oi, via, ua, mobile, bearer, bear, xip, xurl, ip, url, refer, dtime FROM [tblVisit] WHERE webid = " + webid.ToString + " ORDER BY id DESC"
            dv = SQLHelper.ExecuteDataTable(objConnection, CommandType.Text, cmdText)
            If dv.Rows.Count = 0 Then
                body = Utils.GetTag(body, "List", "<tr><td colspan=""20"">没有记录！</td></tr>")
                body = Utils.GetTag(body, "Page", "1")
            Else
                Dim pagesize As Integer = 10
                Dim strE As String = ""
                ' Zero-based row range: page 3 gives rows 20 to 29, clamped to 20 to 24 when 25
                ' rows exist. A page past the end makes begin exceed end, so the loop adds
                ' nothing.
                Dim page_begin As Integer = (page - 1) * pagesize
                Dim page_end As Integer = page_begin + pagesize - 1
                Dim i As Integer
                If page_end >= dv.Rows.Count - 1 Then
                    page_end = dv.Rows.Count - 1
                End If
                Dim tmpE As String
                ' Indexes follow the SELECT list order, so changing that list means changing these
                ' indexes. Every field but id is HTML-encoded.
                For i = page_begin To page_end
                    tmpE = item
                    tmpE = Utils.GetTag(tmpE, "ID", dv.Rows(i)(0).ToString)
                    tmpE = Utils.GetTag(tmpE, "OI", Me.Server.HtmlEncode(dv.Rows(i)(1).ToString))
                    tmpE = Utils.GetTag(tmpE, "Via", Me.Server.HtmlEncode(dv.Rows(i)(2).ToString))
                    tmpE = Utils.GetTag(tmpE, "UA", Me.Server.HtmlEncode(dv.Rows(i)(3).ToString))
                    tmpE = Utils.GetTag(tmpE, "Mobile", Me.Server.HtmlEncode(dv.Rows(i)(4).ToString))
                    tmpE = Utils.GetTag(tmpE, "Bearer", Me.Server.HtmlEncode(dv.Rows(i)(5).ToString))
                    tmpE = Utils.GetTag(tmpE, "Bear", Me.Server.HtmlEncode(dv.Rows(i)(6).ToString))
                    tmpE = Utils.GetTag(tmpE, "XIp", Me.Server.HtmlEncode(dv.Rows(i)(7).ToString))
                    tmpE = Utils.GetTag(tmpE, "XUrl", Me.Server.HtmlEncode(dv.Rows(i)(8).ToString))
                    tmpE = Utils.GetTag(tmpE, "IP", Me.Server.HtmlEncode(dv.Rows(i)(9).ToString))
                    tmpE = Utils.GetTag(tmpE, "Url", Me.Server.HtmlEncode(dv.Rows(i)(10).ToString))
                    tmpE = Utils.GetTag(tmpE, "Refer", Me.Server.HtmlEncode(dv.Rows(i)(11).ToString))
                    tmpE = Utils.GetTag(tmpE, "Dtime", Me.Server.HtmlEncode(dv.Rows(i)(12).ToString))
                    strE += tmpE
                Next
                body = Utils.GetTag(body, "List", strE)
                ' Page links use the total row count and the prefix "?web=N&page=", keeping the
                ' site filter.
                body = Utils.GetTag(body, "Page", SQLHelper.Paging(dv.Rows.Count, pagesize, page, "?web=" + webid.ToString + "&page=", False))
            End If
            dv.Dispose()
        End Using
        ' Ref gets the current raw request URL, URL-encoded.
        body = Utils.GetTag(body, "Ref", Me.Server.UrlEncode(Me.Request.RawUrl))
        Utils.Echo(body)
    End Sub
End Class
