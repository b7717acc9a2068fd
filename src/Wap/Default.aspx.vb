Option Explicit On
Imports System.Data
Imports System.Data.SqlClient
Public Class _Default
    Inherits ClsBase
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim Skin As String = Utils.FileRead("Template/Default.wml")
        Dim Dt As DataTable
        Using Conn As New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
            Dim Dr As SqlDataReader
            Dim Count As Int16 = Utils.GetNum(CStr(ConfigDt.Rows(0)("adver")), 0)
            Dr = SQLHelper.ExecuteReader(Conn, CommandType.Text, "SELECT TOP (" & Count.ToString & ") [id],[name] FROM tblWeb WHERE [adv] = 1 AND [chk] = 1 ORDER BY NEWID()")
            Dim links As String = ""
            If Dr.HasRows Then
                While Dr.Read
                    links &= "*<a href=""Out.aspx?id=" & Dr(0).ToString() & """>" & Server.HtmlEncode(Dr(1).ToString()) & "</a><br />"
                End While
                Skin = Utils.GetTag(Skin, "ADV", links)
            Else
                Skin = Utils.GetTag(Skin, "ADV", "")
            End If
            Dr.Close()
            Count = Utils.GetNum(CStr(ConfigDt.Rows(0)("nums")), 0)
            Dt = SQLHelper.ExecuteDataTable(Conn, CommandType.Text, "SELECT TOP (" & Count.ToString & ") [id],[short] FROM [tblWeb] WHERE [cmd] = 1 AND [chk] = 1 AND [adv] = 0 ORDER BY [ord]")
            If Dt.Rows.Count = 0 Then
                Skin = Utils.GetTag(Skin, "Web", "")
            Else
                links = ""
                For i As Integer = 0 To Dt.Rows.Count - 1
                    links &= "<a href=""Out.aspx?id=" & Dt.Rows(i)(0).ToString() & """>" & Server.HtmlEncode(Dt.Rows(i)(1).ToString()) & "</a>"
                    If ((i + 1) Mod 5 = 0) OrElse (i + 1 = Dt.Rows.Count) Then
                        links &= "<br />"
                    Else
                        links &= "|"
                    End If
                Next
                Skin = Utils.GetTag(Skin, "Web", links)
            End If
            Dt.Dispose()
            Dr = SQLHelper.ExecuteReader(Conn, CommandType.Text, "SELECT TOP (" & Count.ToString & ") [id],[name] FROM [tblWeb] WHERE [chk] = 1 AND [cmd] = 0 AND [adv] = 0 ORDER BY [flag_in] DESC")
            links = "<img src=""images/d1.gif"" alt=""."" /><a href=""http://links.example/"">精品私密网址大全</a><br />"
            Dim b As Int16
            If Dr.HasRows Then
                b = 0
                While Dr.Read
                    links += "<img src=""images/d" + IIf(b < 3, "1", "2") + ".gif"" alt=""."" /><a href=""Out.aspx?id=" + Utils.Left(Dr(0).ToString(), 16, "") + """>" + Server.HtmlEncode(Dr(1).ToString()) + "</a><br />"
                    b += 1
                End While
            End If
            Skin = Utils.GetTag(Skin, "List", links)
            Dr.Close()
        End Using
        Skin = Utils.GetTag(Skin, "SiteName", ConfigDt.Rows(0)("name").ToString())
        Skin = Utils.GetTag(Skin, "SiteUrl", ConfigDt.Rows(0)("url").ToString())
        Skin = Utils.GetTag(Skin, "Now", Now().ToString("M-d h:m"))
        Utils.Echo(Skin)
        ConfigDt.Dispose()
    End Sub
End Class
