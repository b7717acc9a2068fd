Imports System.Web

''' <summary>
''' Renders the WML error card from Template/err.wml, filling its Msg and Ref tags from the msg and
''' ref query values, with a fallback message and "./" when either is empty.
''' </summary>
Public Class Err
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.ContentType = "text/vnd.wap.wml"
        Dim msg As String = Utils.GetQ("msg")
        Dim ref As String = Utils.GetQ("ref")
        If msg = "" Then msg = "未知错误！正在返回..."
        If ref = "" Then ref = "./"
        Dim Skin As String = Utils.FileRead("Template/err.wml")
        ' Both values are HTML-encoded and then every $ is doubled before substitution; the other
        ' pages pass values to GetTag without this doubling.
        Skin = Utils.GetTag(Skin, "Msg", HttpUtility.HtmlEncode(msg).Replace("$", "$$"))
        Skin = Utils.GetTag(Skin, "Ref", HttpUtility.HtmlEncode(ref).Replace("$", "$$"))
        Utils.Echo(Skin)
    End Sub
End Class
