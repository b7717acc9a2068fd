Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Builds the WML detail card for one listed site: a block of advertised links, then the site's
''' stored fields, then site-wide settings from ConfigDt. An id of 0 or an id with no row redirects
''' instead of rendering.
''' </summary>
Public Class Item
    Inherits ClsBase
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim id As Integer = Utils.ToInt(Utils.GetQ("id"))
        If (id = 0) Then Response.Redirect("List.aspx")
        Dim Skin As String = Utils.FileRead("Template/Item.wml")
        Using Conn As New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
            Dim Dr As SqlDataReader
            ' The number of advertised links comes from the adver setting through GetNum, and the
            ' highest ord values come first.
            Dim Count As Int16 = Utils.GetNum(CStr(ConfigDt.Rows(0)("adver")), 2)
            Dr = SQLHelper.ExecuteReader(Conn, CommandType.Text, "SELECT TOP (" & Count.ToString & ") [id],[name] FROM tblWeb WHERE [adv] = 1 AND [chk] = 1 ORDER BY [ord] DESC")
            If Dr.HasRows Then
                Dim links As String = ""
                While Dr.Read
                    ' Each link goes through Out.aspx, so following it is counted there; names are
                    ' HTML-encoded.
                    links &= "*<a href=""Out.aspx?id=" & Dr(0).ToString() & """>" & Server.HtmlEncode(Dr(1).ToString()) & "</a><br />"
                End While
                Skin = Utils.GetTag(Skin, "ADV", links)
            Else
                ' ADV is filled with an empty string so the template's tag is still substituted.
                Skin = Utils.GetTag(Skin, "ADV", "")
            End If
            Dr.Close()
            Dr = SQLHelper.ExecuteReader(Conn, CommandType.Text, "SELECT [name],[short],[url],[intro],[out],[in],[Qq],[mobi] FROM [tblWeb] WHERE id=" & id.ToString)
            ' A redirect here ends the response, so nothing below renders for an id with no row.
            If Not Dr.Read() Then
                Response.Redirect("Err.aspx?msg=" + Server.UrlEncode("参数错误！") + "&ref=Default.aspx")
            Else
                Skin = Utils.GetTag(Skin, "Name", Server.HtmlEncode(Dr(0).ToString()))
                Skin = Utils.GetTag(Skin, "Short", Server.HtmlEncode(Dr(1).ToString()))
                Skin = Utils.GetTag(Skin, "Url", Server.HtmlEncode(Dr(2).ToString()))
                Skin = Utils.GetTag(Skin, "Intro", Server.HtmlEncode(Dr(3).ToString()))
                Skin = Utils.GetTag(Skin, "Out", Dr(4).ToString())
                Skin = Utils.GetTag(Skin, "In", Dr(5).ToString())
                Skin = Utils.GetTag(Skin, "Qq", Server.HtmlEncode(Dr(6).ToString()))
                Skin = Utils.GetTag(Skin, "Mobi", Server.HtmlEncode(Dr(7).ToString()))
                Skin = Utils.GetTag(Skin, "Title", Server.HtmlEncode(Dr(0).ToString()))
            End If
            Dr.Close()
        End Using
        Skin = Utils.GetTag(Skin, "ID", id.ToString())
        Skin = Utils.GetTag(Skin, "SiteName", ConfigDt.Rows(0)("name").ToString())
        Skin = Utils.GetTag(Skin, "SiteUrl", ConfigDt.Rows(0)("url").ToString())
        ' M-d h:m gives unpadded 12-hour time: 14:05 on 3 March prints as 3-3 2:5.
        Skin = Utils.GetTag(Skin, "Now", Now().ToString("M-d h:m"))
        Utils.Echo(Skin)
        ConfigDt.Dispose()
    End Sub
End Class
