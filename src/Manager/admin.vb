Imports System.Data.SqlClient
Imports System.Web.UI

' Base page of the Manager pages: a page runs only while the login set by Action.aspx holds.
Public Class admin
    Inherits Page

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        Dim user As String = Utils.GetC("Web", "user")
        Dim pass As String = Utils.GetC("Web", "pass")
        If user = "" OrElse pass = "" OrElse Utils.ToInt(SQLHelper.ExecuteScalar(SQLHelper.ConnectionStringLocalTransaction, CommandType.Text, "SELECT Count(*) FROM [tblSystem] WHERE [admin]=@admin AND [adminpass]=@adminpass", _
            New SqlParameter("@admin", user), New SqlParameter("@adminpass", pass))) = 0 Then
            Response.Redirect("index.aspx")
        End If
        MyBase.OnInit(e)
    End Sub
End Class
