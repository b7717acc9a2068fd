Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Counts one incoming visit for the given site id, then always sends the client back to
''' Default.aspx. A visit counts only from a mobile client carrying neither the In cookie entry nor
''' the session key for that id; both markers are then set, so later requests carrying them are not
''' counted.
''' </summary>
Public Class InPage
    Inherits ClsBase
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim id As Integer = Utils.ToInt(Utils.GetQ("id"))
        If (id = 0) Then Response.Redirect("Default.aspx")
        Using Conn As New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
            '--检察数据库中是否有记录
            Dim Num As Integer = Utils.ToInt(SQLHelper.ExecuteScalar(Conn, CommandType.Text, "SELECT COUNT(*) FROM [tblWeb] WHERE id=" & id.ToString))
            ' Response.Redirect ends the response, so an id of 0 or an id with no row stops here.
            If (Num = 0) Then
                Response.Redirect("Default.aspx")
            End If
            If Utils.GetC("In", "Count" + id.ToString) = "" AndAlso Utils.GetS("In_Count_" & id.ToString) = "" AndAlso IsMobile Then
                Utils.WebIn(Conn, "tblWeb", "id = " & id.ToString)
                Utils.SetC("In", "Count" + id.ToString, Now().ToString, 1)
                Utils.SetS("In_Count_" & id.ToString, Now().ToString)
            End If
            ConfigDt.Dispose()
            Response.Redirect("Default.aspx")
        End Using
    End Sub
End Class
