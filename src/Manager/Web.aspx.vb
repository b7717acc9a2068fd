Imports System.Data
Imports System.Data.SqlClient

Partial Public Class Manager_Web
    Inherits admin

    ''' <summary>
    ''' Runs the manager's list of tblWeb entries and every action on it, chosen in Page_Load by
    ''' act. oact applies a batch ord update (oact recom) or a batch delete (oact dele) to the ids
    ''' posted in the id field. save flips one row's chk flag, and dele removes one row. Any other
    ''' act renders web.html with 20 rows per page, optionally filtered by the Web value. Actions
    ''' report through Utils.JsShowInfo and pass ref, which defaults to Web.aspx.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' act is lowercased, so links using Act=save still reach the save case.
        Dim act As String = Utils.GetQ("act").ToLower()
        Dim ref As String = Utils.GetQ("ref")
        If ref = "" Then
            ref = "Web.aspx"
        End If
        Dim id As Integer = Utils.ToInt(Utils.GetQ("id"))
        Select Case act
            Case "oact"
                ' oact is compared case-sensitively, and the recom and dele blocks are each tested
                ' in turn rather than as alternatives.
                If Utils.GetQ("oact") = "recom" Then
                    Dim arrstr() As String
                    Dim oid As String = Utils.GetF("id")
                    Dim Str As String
                    Dim i As Int16
                    If oid = "" Then
                        Utils.JsShowInfo("请选择要修改的记录!~", "", 0)
                    End If
                    ' IndexOf > 0 means a comma after the first character. For example, "3,5"
                    ' builds one UPDATE per positive id, each setting ord from the matching
                    ' ord_<id> field, such as "UPDATE tblWeb SET ord = 2 WHERE id = 3;", and all
                    ' of them are sent as a single batch.
                    If oid.IndexOf(",") > 0 Then
                        arrstr = oid.Split(",")
                        Str = ""
                        For i = 0 To arrstr.Length - 1
                            ' Parts whose Utils.ToInt value is not positive are left out of the
                            ' batch.
                            If Utils.ToInt(arrstr(i)) > 0 Then
                                Str += "UPDATE tblWeb SET ord = " + Utils.ToInt(Utils.GetF("ord_" + arrstr(i))).ToString() + " WHERE id = " + Utils.ToInt(arrstr(i)).ToString() + ";"
                            End If
                        Next
                        SQLHelper.ExecuteNonQuery(SQLHelper.ConnectionStringLocalTransaction, CommandType.Text, Str)
                        Utils.JsShowInfo("排序更新成功!", ref, 1)
                    Else
                        ' A single id is updated only when it converts to a positive integer.
                        If Utils.ToInt(oid) > 0 Then
                            SQLHelper.ExecuteNonQuery(SQLHelper.ConnectionStringLocalTransaction, CommandType.Text, "UPDATE tblWeb SET ord = " + Utils.ToInt(Utils.GetF("ord_" + oid)).ToString() + " WHERE id = " + Utils.ToInt(oid).ToString())
                            Utils.JsShowInfo("排序更新成功!", ref, 1)
                        End If
                    End If
                End If
                If Utils.GetQ("oact") = "dele" Then
                    Dim oid As String
                    oid = Utils.GetF("id")
                    ' Here any comma, even a leading one, selects the list form. Every part is
                    ' converted with Utils.ToInt and the numbers are joined into an IN list, so
                    ' "4,9" gives id IN (4,9).
                    If oid.IndexOf(",") > -1 Then
                        Dim ids As New List(Of String)
                        For Each part As String In oid.Split(","c)
                            ids.Add(Utils.ToInt(part).ToString())
                        Next
                        SQLHelper.ExecuteNonQuery(SQLHelper.ConnectionStringLocalTransaction, CommandType.Text, "DELETE FROM [tblWeb] WHERE id IN (" + String.Join(",", ids.ToArray()) + ")")
                        Utils.JsShowInfo("资源批量删除成功!", ref, 1)
                    Else
                        SQLHelper.ExecuteNonQuery(SQLHelper.ConnectionStringLocalTransaction, CommandType.Text, "DELETE FROM [tblWeb] WHERE id = " + Utils.ToInt(oid).ToString())
                        Utils.JsShowInfo("资源批量删除成功!", ref, 1)
                    End If
                End If
            Case "save"
                Using cn As New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
                    ' The toggle reads chk first: a stored 1 is set to 0, and any other result is
                    ' set to 1.
                    If SQLHelper.ExecuteScalar(cn, CommandType.Text, "SELECT [chk] FROM [tblWeb] WHERE [id]=" + id.ToString()) = 1 Then
                        SQLHelper.ExecuteNonQuery(cn, CommandType.Text, "UPDATE [tblWeb] SET [chk] = 0 WHERE [id]=" + id.ToString())
                        Utils.JsShowInfo("取消审核成功！", ref, 1)
                    Else
                        SQLHelper.ExecuteNonQuery(cn, CommandType.Text, "UPDATE [tblWeb] SET [chk] = 1 WHERE [id]=" + id.ToString())
                        Utils.JsShowInfo("审核成功！", ref, 1)
                    End If
                End Using
            Case "dele"
                ' An id of 0 is reported as a parameter error through JsShowInfo.
                If id = 0 Then
                    Utils.JsShowInfo("参数错误！", "", 0)
                End If
                Using cn As New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
                    SQLHelper.ExecuteNonQuery(cn, CommandType.Text, "DELETE FROM tblWeb WHERE id = " + id.ToString())
                    Utils.JsShowInfo("", ref, 1)
                End Using

            Case Else
                Dim temp As String = Utils.FileRead("../Manager/Template/web.html")
                ' tempItem is the row template found between the <!--Item and Item--> markers. A
                ' copy is filled for each row, and the copies are concatenated into the List tag.
                Dim tempItem As String = Utils.StrSub(temp, "<!--Item", "Item-->")
                Dim pageIndex As Integer = Utils.ToInt(Utils.GetQ("page"))
                ' Page numbers start at 1, so a page value of 0 is treated as page 1.
                If pageIndex = 0 Then
                    pageIndex = 1
                End If
                Using cn As New SqlConnection(SQLHelper.ConnectionStringLocalTransaction)
                    Dim dt As DataTable
                    Dim sqlstr As String = "SELECT [id],[name],[short],[url],[cmd],[chk],[out],[in],[adv],[ord] FROM [tblWeb]"
                    Dim filter As Integer = Utils.ToInt(Utils.GetQ("Web"))
                    ' Web values 1 to 5 each add one WHERE clause, and any other value, such as 0,
                    ' lists all rows.
                    Select Case filter
                        Case 5
                            sqlstr += " WHERE adv = 0 and cmd = 0 and chk = 1"
                        Case 4
                            sqlstr += " WHERE adv = 1"
                        Case 3
                            sqlstr += " WHERE chk = 0"
                        Case 2
                            sqlstr += " WHERE chk = 1 and cmd = 0 and adv = 0"
                        Case 1
                            sqlstr += " WHERE cmd = 1"
                    End Select
                    ' Rows sort by ord ascending and, within equal ord, by id descending. The
                    ' whole filtered table is loaded and then paged in memory below.
                    sqlstr += " ORDER BY ord, id DESC"
                    dt = SQLHelper.ExecuteDataTable(cn, CommandType.Text, sqlstr)
                    If dt.Rows.Count = 0 Then
                        ' An empty result gets one "no records" row spanning 5 columns, and the
                        ' Page tag is set to 1.
                        temp = Utils.GetTag(temp, "List", "<tr><td colspan=""5"">没有记录！</td></tr>")
                        temp = Utils.GetTag(temp, "Page", "1")
                    Else
                        Dim pageSize As Integer = 20
                        Dim tmpstr As String = ""
                        ' For page 3 with 45 rows, pageStart is 40 and pageEnd is 59, which is
                        ' clamped to 44, so rows 40 to 44 are shown.
                        Dim pageStart As Integer = (pageIndex - 1) * pageSize
                        Dim pageEnd As Integer = pageStart + pageSize - 1
                        Dim i As Integer
                        If pageEnd >= dt.Rows.Count - 1 Then
                            pageEnd = dt.Rows.Count - 1
                        End If

                        For i = pageStart To pageEnd
                            Dim strTemp As String = tempItem
                            strTemp = Utils.GetTag(strTemp, "ID", dt.Rows(i).Item(0).ToString())
                            strTemp = Utils.GetTag(strTemp, "Name", Server.HtmlEncode(dt.Rows(i).Item(1).ToString()))
                            strTemp = Utils.GetTag(strTemp, "Short", Server.HtmlEncode(dt.Rows(i).Item(2).ToString()))
                            strTemp = Utils.GetTag(strTemp, "Url", Server.HtmlEncode(dt.Rows(i).Item(3).ToString()))
                            strTemp = Utils.GetTag(strTemp, "Cmd", IIf(Utils.ToInt(dt.Rows(i).Item(4)) = 1, "推荐", ""))
                            ' Chk becomes a link back to this page with Act=save and the row id,
                            ' so following it runs the save toggle. Only the link text differs
                            ' between the two states.
                            strTemp = Utils.GetTag(strTemp, "Chk", IIf(Utils.ToInt(dt.Rows(i).Item(5)) = 1, "<a href=""Web.aspx?Act=save&amp;id=" + dt.Rows(i).Item(0).ToString() + """>已审</a>", "<a href=""Web.aspx?Act=save&amp;id=" + dt.Rows(i).Item(0).ToString() + """>未审</a>"))
                            strTemp = Utils.GetTag(strTemp, "Ord", dt.Rows(i).Item(9).ToString())
                            strTemp = Utils.GetTag(strTemp, "Out", dt.Rows(i).Item(6).ToString())
                            strTemp = Utils.GetTag(strTemp, "In", dt.Rows(i).Item(7).ToString())
                            strTemp = Utils.GetTag(strTemp, "Adv", IIf(Utils.ToInt(dt.Rows(i).Item(8)) = 1, "广告", ""))
                            tmpstr += strTemp
                        Next
                        temp = Utils.GetTag(temp, "List", tmpstr)
                        ' The Page tag gets SQLHelper.Paging's output for the total row count,
                        ' page size and current page. Its links are built on
                        ' "?Web=<filter>&page=", so the filter is kept from page to page.
                        temp = Utils.GetTag(temp, "Page", SQLHelper.Paging(dt.Rows.Count, pageSize, pageIndex, "?Web=" + filter.ToString() + "&page=", False))
                    End If
                    dt.Dispose()
                End Using
                ' The current raw URL, URL-encoded, fills the Ref tag.
                temp = Utils.GetTag(temp, "Ref", Server.UrlEncode(Request.RawUrl))
                Utils.Echo(temp)
        End Select
    End Sub
End Class
