Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

Public Class Manager_System
    Inherits admin

    ''' <summary>
    ''' Shows and saves the site settings. With act=save in the query string, it validates the
    ''' posted form, writes tblSystem and refreshes the cached config. In every case, it then fills
    ''' System.html from the config table read at the start of the request.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim arr() As String
        Dim i, j As Int16
        Dim act As String
        Dim body As String
        Dim config As New DataTable
        Dim objConnection As SqlConnection

        ' Rendering below reads config.Rows(0), so Application("Config") must already hold a table
        ' with at least one row; the empty DataTable has no row 0.
        If Not Application("Config") Is Nothing Then
            config = DirectCast(Application("Config"), DataTable)
        End If

        act = Utils.GetQ("act").ToLower
        If act = "save" Then
            Dim name As String = Utils.GetF("name")
            If name = "" Then
                Utils.JsShowInfo("网站不能为空！", "", 0)
            End If

            Dim url As String = Utils.GetF("url")
            If url = "" Then
                Utils.JsShowInfo("网址不能为空！", "", 0)
            End If

            Dim aname As String = Utils.GetF("admin")
            If aname = "" Then
                Utils.JsShowInfo("管理员不能为空！", "", 0)
            End If

            ' A blank password field leaves the stored password unchanged; only a non-empty one is
            ' checked for 5 to 20 characters and compared with the confirmation field.
            Dim apass As String = Utils.GetF("adminpass")
            If apass <> "" Then
                Dim apass1 As String
                apass1 = Utils.GetF("adminpass1")
                If Utils.Len(apass) < 5 OrElse Utils.Len(apass) > 20 Then
                    Utils.JsShowInfo("密码必须在5-20个字符之间！", "", 0)
                End If
                If apass1 <> apass Then
                    Utils.JsShowInfo("两次密码必须一致！", "", 0)
                End If
            End If

            ' Together the four alternatives reject every input unless nums1, nums2 and nums3 are
            ' all nonzero: 10,20,0 trips the first clause and 0,20,5 the last, while 10,20,5
            ' passes.
            If (Utils.ToInt(Utils.GetF("nums1")) <> 0 AndAlso Utils.ToInt(Utils.GetF("nums2")) <> 0 AndAlso Utils.ToInt(Utils.GetF("nums3")) = 0) OrElse (Utils.ToInt(Utils.GetF("nums1")) <> 0 AndAlso Utils.ToInt(Utils.GetF("nums2")) = 0) OrElse (Utils.ToInt(Utils.GetF("nums1")) = 0 AndAlso Utils.ToInt(Utils.GetF("nums2")) <> 0) OrElse (Utils.ToInt(Utils.GetF("nums1")) = 0 OrElse Utils.ToInt(Utils.GetF("nums2")) = 0) Then
                Utils.JsShowInfo("记录条数设置错误!", "", 0)
            End If
            ' Kept as one comma-joined string such as "10,20,5", which the render step splits back
            ' into the Nums1 to Nums3 tags.
            Dim nums As String = String.Concat(New String() {Utils.ToInt(Utils.GetF("nums1")).ToString, ",", Utils.ToInt(Utils.GetF("nums2")).ToString, ",", Utils.ToInt(Utils.GetF("nums3")).ToString})

            ' Same all-three-nonzero rule as the record counts, applied to the three advert
            ' counts.
            If (Utils.ToInt(Utils.GetF("adver1")) <> 0 AndAlso Utils.ToInt(Utils.GetF("adver2")) <> 0 AndAlso Utils.ToInt(Utils.GetF("adver3")) = 0) OrElse (Utils.ToInt(Utils.GetF("adver1")) <> 0 AndAlso Utils.ToInt(Utils.GetF("adver2")) = 0) OrElse (Utils.ToInt(Utils.GetF("adver1")) = 0 AndAlso Utils.ToInt(Utils.GetF("adver2")) <> 0) OrElse (Utils.ToInt(Utils.GetF("adver1")) = 0 OrElse Utils.ToInt(Utils.GetF("adver2")) = 0) Then
                Utils.JsShowInfo("广告条数设置错误!", "", 0)
            End If
            Dim adver As String = String.Concat(New String() {Utils.ToInt(Utils.GetF("adver1")).ToString, ",", Utils.ToInt(Utils.GetF("adver2")).ToString, ",", Utils.ToInt(Utils.GetF("adver3")).ToString})

            Dim shut As Integer = Utils.ToInt(Utils.GetF("shut"))
            Dim chk As Integer = Utils.ToInt(Utils.GetF("chk"))
            Dim access As Integer = Utils.ToInt(Utils.GetF("access"))
            Dim page As String = Utils.GetF("page")
            ' Page body and regexp are HTML-encoded before storage, so the database and cached
            ' config hold encoded text, and the template later receives it as stored.
            Dim pagebody As String = Me.Server.HtmlEncode(Utils.GetF("pagebody"))
            Dim regexp As String = Me.Server.HtmlEncode(Utils.GetF("regexp"))

            objConnection = New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
            Try
                ' With no WHERE clause the UPDATE changes every row of tblSystem, treating the
                ' table as one settings row to match the TOP 1 read below; adminpass is set only
                ' when a new password was given.
                SQLHelper.ExecuteNonQuery(objConnection, CommandType.Text, "UPDATE tblSystem SET [name]=@name,[url]=@url,[admin]=@admin" + IIf(apass = "", "", ",[adminpass]='" + Utils.GetMd5(apass, 32) + "'") + ",[nums]='" + nums + "',[adver]='" + adver + "',[shut]=" + shut.ToString + ",[checked]=" + chk.ToString + ",[access]=" + access.ToString + ",[page]=@page, [pagebody]=@pagebody,[regexp]=@regexp", New SqlParameter("@name", name), New SqlParameter("@url", url), New SqlParameter("@admin", aname), New SqlParameter("@page", page), New SqlParameter("@pagebody", pagebody), New SqlParameter("@regexp", regexp))
                ' The cached table is replaced under the application lock so concurrent requests
                ' never write Application("Config") at once; later requests see the saved values.
                Application.Lock()
                Application("Config") = SQLHelper.ExecuteDataTable(objConnection, CommandType.Text, "SELECT TOP 1 * FROM tblSystem")
                Application.UnLock()
                Utils.JsShowInfo("控制修改成功！", "System.aspx", 1)
            Finally
                objConnection.Dispose()
            End Try
        End If

        body = Utils.FileRead("../Manager/Template/System.html")
        body = Utils.GetTag(body, "Name", config.Rows(0)("name").ToString)
        body = Utils.GetTag(body, "Url", config.Rows(0)("url").ToString)
        body = Utils.GetTag(body, "Admin", config.Rows(0)("admin").ToString)

        ' One tag per comma-separated part, numbered from 1: "10,20,5" fills Nums1=10, Nums2=20,
        ' Nums3=5.
        arr = config.Rows(0)("nums").ToString().Split(","c)
        For i = 0 To arr.Length - 1
            body = Utils.GetTag(body, "Nums" + (i + 1).ToString, arr(i))
        Next i

        arr = config.Rows(0)("adver").ToString().Split(","c)
        For j = 0 To arr.Length - 1
            body = Utils.GetTag(body, "Adver" + (j + 1).ToString, arr(j))
        Next j

        body = Utils.GetTag(body, "Shut", config.Rows(0)("shut").ToString)
        body = Utils.GetTag(body, "RegExp", config.Rows(0)("regexp").ToString)
        body = Utils.GetTag(body, "Access", config.Rows(0)("access").ToString)
        body = Utils.GetTag(body, "Chk", config.Rows(0)("checked").ToString)
        body = Utils.GetTag(body, "Page", config.Rows(0)("page").ToString)
        body = Utils.GetTag(body, "Pagebody", config.Rows(0)("pagebody").ToString)

        ' Hit counters are display-only here; the save branch never writes these columns.
        body = Utils.GetTag(body, "Hit", config.Rows(0)("hit").ToString)
        body = Utils.GetTag(body, "Hit_day", config.Rows(0)("hit_day").ToString)
        body = Utils.GetTag(body, "Hit_week", config.Rows(0)("hit_week").ToString)
        body = Utils.GetTag(body, "Hit_month", config.Rows(0)("hit_month").ToString)
        body = Utils.GetTag(body, "Hit_year", config.Rows(0)("hit_year").ToString)

        config.Dispose()
        Utils.Echo(body)
    End Sub
End Class
