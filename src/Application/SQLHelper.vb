Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Text

Public Class SQLHelper

    Public Shared ReadOnly ConnectionStringLocalTransaction As String = ConfigurationManager.ConnectionStrings("SQLConnString").ConnectionString

    Private Shared Function PrepareCommand(ByVal conn As SqlConnection, ByVal cmdType As CommandType, ByVal cmdText As String, ByVal cmdParms() As SqlParameter) As SqlCommand
        If conn.State <> ConnectionState.Open Then
            conn.Open()
        End If
        Dim cmd As New SqlCommand(cmdText, conn)
        cmd.CommandType = cmdType
        If Not cmdParms Is Nothing Then
            cmd.Parameters.AddRange(cmdParms)
        End If
        Return cmd
    End Function

    Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal cmdType As CommandType, ByVal cmdText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
        Using conn As New SqlConnection(connectionString)
            Return ExecuteNonQuery(conn, cmdType, cmdText, commandParameters)
        End Using
    End Function

    Public Shared Function ExecuteNonQuery(ByVal connection As SqlConnection, ByVal cmdType As CommandType, ByVal cmdText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
        Using cmd As SqlCommand = PrepareCommand(connection, cmdType, cmdText, commandParameters)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ' No row gives DBNull, so that a caller's ToString() reads "" (Out.aspx).
    Public Shared Function ExecuteScalar(ByVal connectionString As String, ByVal cmdType As CommandType, ByVal cmdText As String, ByVal ParamArray commandParameters() As SqlParameter) As Object
        Using conn As New SqlConnection(connectionString)
            Return ExecuteScalar(conn, cmdType, cmdText, commandParameters)
        End Using
    End Function

    Public Shared Function ExecuteScalar(ByVal connection As SqlConnection, ByVal cmdType As CommandType, ByVal cmdText As String, ByVal ParamArray commandParameters() As SqlParameter) As Object
        Using cmd As SqlCommand = PrepareCommand(connection, cmdType, cmdText, commandParameters)
            Dim val As Object = cmd.ExecuteScalar()
            If val Is Nothing Then
                Return DBNull.Value
            End If
            Return val
        End Using
    End Function

    Public Shared Function ExecuteDataTable(ByVal connectionString As String, ByVal cmdType As CommandType, ByVal cmdText As String, ByVal ParamArray commandParameters() As SqlParameter) As DataTable
        Using conn As New SqlConnection(connectionString)
            Return ExecuteDataTable(conn, cmdType, cmdText, commandParameters)
        End Using
    End Function

    Public Shared Function ExecuteDataTable(ByVal connection As SqlConnection, ByVal cmdType As CommandType, ByVal cmdText As String, ByVal ParamArray commandParameters() As SqlParameter) As DataTable
        Dim dt As New DataTable
        Using cmd As SqlCommand = PrepareCommand(connection, cmdType, cmdText, commandParameters)
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' The connection stays open: the pages run more commands on it after closing the reader.
    Public Shared Function ExecuteReader(ByVal connection As SqlConnection, ByVal cmdType As CommandType, ByVal cmdText As String, ByVal ParamArray commandParameters() As SqlParameter) As SqlDataReader
        Return PrepareCommand(connection, cmdType, cmdText, commandParameters).ExecuteReader()
    End Function

    Private Shared Function PageCount(ByVal recordCount As Integer, ByVal pageSize As Integer) As Integer
        Return Math.Max(1, CInt(Math.Ceiling(recordCount / pageSize)))
    End Function

    ' Admin list page links. Every caller passes False for the last argument; no other value is asked for.
    Public Shared Function Paging(ByVal recordCount As Integer, ByVal pageSize As Integer, ByVal page As Integer, ByVal url As String, ByVal reserved As Boolean) As String
        Dim count As Integer = PageCount(recordCount, pageSize)
        Dim sb As New StringBuilder
        sb.Append("共" & recordCount & "条 第" & page & "/" & count & "页 ")
        If page > 1 Then
            sb.Append("<a href=""" & url & "1"">首页</a> <a href=""" & url & (page - 1) & """>上一页</a> ")
        End If
        If page < count Then
            sb.Append("<a href=""" & url & (page + 1) & """>下一页</a> <a href=""" & url & count & """>尾页</a>")
        End If
        Return sb.ToString()
    End Function

    Public Shared Function WapPaging(ByVal recordCount As Integer, ByVal pageSize As Integer, ByVal page As Integer, ByVal url As String) As String
        Dim count As Integer = PageCount(recordCount, pageSize)
        Dim sb As New StringBuilder
        If page < count Then
            sb.Append("<a href=""" & url & (page + 1) & """>下页</a> ")
        End If
        If page > 1 Then
            sb.Append("<a href=""" & url & (page - 1) & """>上页</a> ")
        End If
        sb.Append(page & "/" & count & "页<br />")
        Return sb.ToString()
    End Function

End Class
