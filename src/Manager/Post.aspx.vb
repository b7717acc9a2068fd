Imports System.Data
Imports System.Data.SqlClient

Partial Public Class Manager_Post
    Inherits admin

    ''' <summary>
    ''' Adds or edits one tblWeb site entry. When act is save, the form fields are read and either
    ''' inserted as a new row (id 0) or written over the row with that id. After that, post.html is
    ''' always filled and passed to Utils.Echo: with the stored row for a nonzero id, or with fixed
    ''' defaults for id 0.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' ToLower makes act case-insensitive, so Save also takes the save path. An id of 0 inserts
        ' a new row, and any other value updates that row.
        Dim act As String = Utils.GetQ("act").ToLower()
        Dim tmpstr As String
        Dim id As Integer = Utils.ToInt(Utils.GetQ("id"))

        If act = "save" Then
            Dim chk As Integer
            Dim adv As Integer
            Dim cmd As Integer
            Dim intro As String
            Dim url As String
            Dim ord As Integer
            Dim name As String
            Dim [Short] As String
            Dim qq As String
            Dim mobi As String
            url = Utils.GetF("url")
            If url = "" Then
                Utils.JsShowInfo("网址不能为空！", "", 0)
            End If
            ord = Utils.ToInt(Utils.GetF("ord"))
            name = Utils.GetF("name")
            If name = "" Then
                Utils.JsShowInfo("网址名称不能为空！", "", 0)
            End If
            intro = Utils.GetF("intro")
            qq = Utils.GetF("qq")
            mobi = Utils.GetF("mobi")
            ' chk, cmd, adv and ord pass through Utils.ToInt, so they are integers before being
            ' placed into the SQL text, while the text fields go in as parameters.
            chk = Utils.ToInt(Utils.GetF("chk"))
            cmd = Utils.ToInt(Utils.GetF("cmd"))
            adv = Utils.ToInt(Utils.GetF("adv"))
            [Short] = Utils.GetF("short")
            If id = 0 Then
                Using cn As New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
                    ' The numeric columns are spliced in as integer text. For example, chk 1, cmd
                    ' 0, adv 0 and ord 5 give "...,1,0,@qq,@mobi,0,5)". The six string columns use
                    ' named parameters.
                    SQLHelper.ExecuteNonQuery(cn, CommandType.Text, "INSERT INTO tblWeb ([name],[short],[url],[intro],[chk],[cmd],[Qq],[mobi],[adv],[ord]) VALUES (@name,@short,@url,@intro," + chk.ToString() + "," + cmd.ToString() + ",@qq,@mobi," + adv.ToString() + "," + ord.ToString() + ")", _
                        New SqlParameter("@name", name), New SqlParameter("@short", [Short]), New SqlParameter("@url", url), New SqlParameter("@intro", intro), New SqlParameter("@qq", qq), New SqlParameter("@mobi", mobi))
                    Utils.JsShowInfo("网站添加成功！", "?", 1)
                End Using
            Else
                Using cn As New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
                    SQLHelper.ExecuteNonQuery(cn, CommandType.Text, "UPDATE tblWeb SET [name]=@name,[short]=@short,[url]=@url,[intro]=@intro,[chk]=" + chk.ToString() + ",[cmd]=" + cmd.ToString() + ",[Qq]=@qq,[mobi]=@mobi,[adv]=" + adv.ToString() + ",[ord]=" + ord.ToString() + " WHERE id=" + id.ToString(), _
                        New SqlParameter("@name", name), New SqlParameter("@short", [Short]), New SqlParameter("@url", url), New SqlParameter("@intro", intro), New SqlParameter("@qq", qq), New SqlParameter("@mobi", mobi))
                    Utils.JsShowInfo("网站修改成功！", "Web.aspx", 1)
                End Using
            End If
        End If

        ' The template is read after the save block, so it is filled whether or not act was save.
        tmpstr = Utils.FileRead("../Manager/Template/post.html")

        If id > 0 Then
            ' The column order of this SELECT fixes the indexes used below: 1 name, 2 short, 3
            ' url, 4 intro, 5 cmd, 6 chk, 7 Qq, 8 mobi, 9 adv, 10 ord.
            Dim dt As DataTable = SQLHelper.ExecuteDataTable(SQLHelper.ConnectionStringLocalTransaction, CommandType.Text, "SELECT [id],[name],[short],[url],[intro],[cmd],[chk],[Qq],[mobi],[adv],[ord] FROM tblWeb WHERE id=" + id.ToString())
            If dt.Rows.Count = 0 Then
                Utils.JsShowInfo("网址不存在！", "", 1)
            Else
                Dim i As Integer
                For i = 0 To dt.Rows.Count - 1
                    ' Text columns are HTML-encoded before going into the template, while Cmd,
                    ' Chk, Adv and Ord are inserted as stored.
                    tmpstr = Utils.GetTag(tmpstr, "Name", Server.HtmlEncode(dt.Rows(i).Item(1).ToString()))
                    tmpstr = Utils.GetTag(tmpstr, "Short", Server.HtmlEncode(dt.Rows(i).Item(2).ToString()))
                    tmpstr = Utils.GetTag(tmpstr, "Url", Server.HtmlEncode(dt.Rows(i).Item(3).ToString()))
                    tmpstr = Utils.GetTag(tmpstr, "Intro", Server.HtmlEncode(dt.Rows(i).Item(4).ToString()))
                    tmpstr = Utils.GetTag(tmpstr, "Cmd", dt.Rows(i).Item(5).ToString())
                    tmpstr = Utils.GetTag(tmpstr, "Chk", dt.Rows(i).Item(6).ToString())
                    tmpstr = Utils.GetTag(tmpstr, "Qq", Server.HtmlEncode(dt.Rows(i).Item(7).ToString()))
                    tmpstr = Utils.GetTag(tmpstr, "Mobi", Server.HtmlEncode(dt.Rows(i).Item(8).ToString()))
                    tmpstr = Utils.GetTag(tmpstr, "Adv", dt.Rows(i).Item(9).ToString())
                    tmpstr = Utils.GetTag(tmpstr, "Ord", dt.Rows(i).Item(10).ToString())
                Next
            End If
        Else
            tmpstr = Utils.GetTag(tmpstr, "Name", "")
            tmpstr = Utils.GetTag(tmpstr, "Short", "")
            tmpstr = Utils.GetTag(tmpstr, "Url", "http://")
            tmpstr = Utils.GetTag(tmpstr, "Intro", "")
            tmpstr = Utils.GetTag(tmpstr, "Cmd", 0)
            tmpstr = Utils.GetTag(tmpstr, "Chk", 1)
            tmpstr = Utils.GetTag(tmpstr, "Qq", 0)
            tmpstr = Utils.GetTag(tmpstr, "Mobi", 13)
            tmpstr = Utils.GetTag(tmpstr, "Adv", 0)
            tmpstr = Utils.GetTag(tmpstr, "Ord", 0)
        End If

        ' ID is filled last in both branches, so the template gets 0 for a new entry and the row
        ' id otherwise.
        tmpstr = Utils.GetTag(tmpstr, "ID", id.ToString())

        Utils.Echo(tmpstr)
    End Sub
End Class
