Imports System.Web

Public Class HitCounterPage

    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ua As String
        Response.ContentType = "text/vnd.wap.wml"
        ua = Request.ServerVariables("ALL_RAW").ToLower()
        If ua.IndexOf(" nt ") = -1 Then
            Utils.DirCreate("w/")
            Utils.FileWrite(ua, "w/" + Now().ToString("yyyyMMddHHmmss") + ".txt", True, System.Text.Encoding.UTF8)
        End If
        Response.Redirect("images/count.jpg")
    End Sub

End Class
