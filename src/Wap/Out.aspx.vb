Imports System.Data
Imports System.Data.SqlClient
''' <summary>
''' Sends the client to the stored url of the given site id, first counting one outgoing click when
''' the client is mobile and has neither the Out cookie entry nor the session key for that id. Both
''' markers are then set so repeat clicks are not counted, and an empty url goes to the error card
''' instead.
''' </summary>
Public Class Out
    Inherits ClsBase
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim id As Integer = Utils.ToInt(Utils.GetQ("id"))
        If (id = 0) Then Response.Redirect("Default.aspx")
        Using Conn As New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
            Dim UrlStr As String = SQLHelper.ExecuteScalar(Conn, CommandType.Text, "SELECT [url] FROM [tblWeb] WHERE id=" & id.ToString).ToString()
            If (UrlStr = "") Then
                Response.Redirect("Err.aspx?msg=" + Server.UrlEncode("参数错误！") + "&ref=Default.aspx")
            End If
            If (Utils.GetC("Out", "Count" + id.ToString) = "") AndAlso (Utils.GetS("Out_Count_" & id.ToString) = "") AndAlso IsMobile Then
                Utils.WebOut(Conn, "tblWeb", "id = " & id.ToString)
                Utils.SetC("Out", "Count" + id.ToString, Now().ToString, 1)
                Utils.SetS("Out_Count_" & id.ToString, Now().ToString)
            End If
            ConfigDt.Dispose()
            Response.Redirect(UrlStr)
        End Using
    End Sub
End Class
