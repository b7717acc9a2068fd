' Caches the single row of tblSystem as a DataTable in application state under the key Config, so
' later code can read configuration without querying again. Application_Start tries to load it
' once at startup. Session_Start retries on each new session while the key is still empty, so a
' row added after startup is picked up. Both paths hold the application lock only around the
' write.
Imports System.Web.Security
Imports System.Web.Configuration
Imports System.Data.SqlClient


Namespace ASP
Public Class global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' 在应用程序启动时引发
        Dim tempdata As DataTable
        ' TOP 1 keeps at most one row; with no ORDER BY, the database chooses which row is
        ' returned when the table has several.
        tempdata = SQLHelper.ExecuteDataTable(SQLHelper.ConnectionStringLocalTransaction, CommandType.Text, "SELECT TOP 1 * FROM tblSystem", New SqlParameter() {})
        If tempdata.Rows.Count = 0 Then
            tempdata.Dispose()
            ' No Response exists at application start: Session_Start loads the row again and redirects.
            Return
        End If
        If tempdata.Rows.Count = 0 Then
            tempdata.Dispose()
            Response.Redirect("http://vendor.example/")
        End If

        Application.Lock()
        ' The table is stored only when it has a row, so Session_Start's Nothing check means
        ' nothing has loaded yet.
        Application("Config") = tempdata
        Application.UnLock()

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' 在应用程序关闭时引发
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' 在出现错误时引发
    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' 在会话开始时引发
        If Application("Config") Is Nothing Then
            Dim tempdata As DataTable
            tempdata = SQLHelper.ExecuteDataTable(SQLHelper.ConnectionStringLocalTransaction, CommandType.Text, "SELECT TOP 1 * FROM tblSystem", New SqlParameter() {})
            If tempdata.Rows.Count = 0 Then
                tempdata.Dispose()
                ' Redirect with one argument ends the current response, so when there is no row
                ' the requested page is not run.
                Response.Redirect("Err.aspx?msg=" & Server.UrlEncode("系统错误，请联系管理员！现在将链接到系统官方！") & "&ref=http://vendor.example/")
            End If
            If tempdata.Rows.Count = 0 Then
                tempdata.Dispose()
                Response.Redirect("http://vendor.example/")
            End If

            Application.Lock()
            Application("Config") = tempdata
            Application.UnLock()
        End If
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' 在会话结束时引发
    End Sub

End Class
End Namespace
