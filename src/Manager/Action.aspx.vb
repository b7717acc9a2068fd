Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Manager_Action
	Inherits Page

	''' <summary>
	''' Handles the manager's login and logout: Page_Load reads the Act value and calls Login or
	''' Logout, keeping the Ref value in this field, with "./" used when it is empty. Login counts
	''' attempts in the shared LogTimes value and checks the user name and the MD5 of the password
	''' against tblSystem. On a match it stores the user in Admin and in the Web cookie, and Logout
	''' blanks that cookie's user and pass.
	''' </summary>
	Private Ref As String = ""
	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		Ref = Utils.GetQ("Ref")
		Ref = IIf(Ref = "", "./", Ref)
		Dim act As String = Utils.GetQ("Act")
		' Act is matched case-sensitively, and any other value runs neither method.
		Select Case act
			Case "Logout"
				Logout()
			Case "Login"
				Login()
		End Select
	End Sub

	Private Sub Login()
		' The read and the increment happen under Application.Lock, so two concurrent attempts
		' cannot both read the same count and lose one increment.
		Application.Lock()
		If Utils.ToInt(Utils.GetA("LogTimes")) = 0 Then
			Utils.SetA("LogTimes", "1")
		Else
			Utils.SetA("LogTimes", (Utils.ToInt(Utils.GetA("LogTimes")) + 1).ToString())
		End If
		Application.UnLock()
		If Utils.ToInt(Utils.GetA("LogTimes")) > 100 Then
			Utils.JsShowInfo("超过登陆次数限制.", "", 2)
		End If
		Dim user As String = Utils.GetF("user")
		Dim pass As String = Utils.GetF("pass")
		If user = "" Or pass = "" Then
			Utils.JsShowInfo("用户名和密码不能为空!", "index.aspx", 1)
		End If
		Dim count As Integer = SQLHelper.ExecuteScalar(SQLHelper.ConnectionStringLocalTransaction, CommandType.Text, "select Count(*) from [tblSystem] where [admin] =@admin and [adminpass]=@adminpass", _
			New SqlParameter("@admin", user), New SqlParameter("@adminpass", Utils.GetMd5(pass, 32)))
		If count = 0 Then
			Utils.JsShowInfo("用户名和密码不存在！", "index.aspx", 1)
		Else
			' A successful login sets the shared counter back to 0.
			Utils.SetA("LogTimes", "0")
			Utils.SetS("Admin", user)
			Utils.SetC("Web", "id", count.ToString())
			Utils.SetC("Web", "user", user, 0)
			Utils.SetC("Web", "pass", Utils.GetMd5(pass, 32), 0)
			Utils.JsShowInfo("登陆成功!", "admin.aspx", 1)
		End If
	End Sub

	Private Sub Logout()
		Utils.SetC("Web", "user", "", 0)
		Utils.SetC("Web", "pass", "", 0)
		Utils.JsShowInfo("退出登陆成功! ", "index.aspx", 1)
	End Sub
End Class
