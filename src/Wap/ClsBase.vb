Imports System.Text.RegularExpressions
Imports System.Web.UI

' Base page of the WAP pages: they answer WML and read the tblSystem row cached by Global.asax.
Public Class ClsBase
    Inherits Page

    Protected ReadOnly Property ConfigDt() As DataTable
        Get
            Return DirectCast(Application("Config"), DataTable)
        End Get
    End Property

    ' A handset: a WAP type in Accept, a WAP profile header, or a handset User-Agent.
    Protected ReadOnly Property IsMobile() As Boolean
        Get
            Return (Request.Headers("Accept") & "").ToLower().Contains("wap") OrElse _
                Request.Headers("x-wap-profile") IsNot Nothing OrElse Request.Headers("Profile") IsNot Nothing OrElse _
                Regex.IsMatch(Request.UserAgent & "", "nokia|ericsson|samsung|motorola|sie-|symbian|midp|cldc|up\.browser|netfront|opera mini|ucweb|blackberry|iphone|android|windows ce|mobile", RegexOptions.IgnoreCase)
        End Get
    End Property

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        Response.ContentType = "text/vnd.wap.wml"
        MyBase.OnInit(e)
    End Sub
End Class
