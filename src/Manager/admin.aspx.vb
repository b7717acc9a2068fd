Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Manager_admin
    Inherits admin

    ''' <summary>
    ''' Reads ../Manager/Template/admin.html and passes its whole text unchanged to Utils.Echo.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		Utils.Echo(Utils.FileRead("../Manager/Template/admin.html"))
	End Sub
End Class
