Imports System.Data.SqlClient
''' <summary>
''' Fills Template/Page.wml from the single ConfigDt row: the Page tag gets the page setting as is,
''' and Pagebody gets pagebody after Utils.UBB, followed by the site name, url and current time.
''' </summary>
Public Class _Page
    Inherits ClsBase
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim Skin As String = Utils.FileRead("Template/Page.wml")
        Skin = Utils.GetTag(Skin, "Page", ConfigDt.Rows(0)("page"))
        Skin = Utils.GetTag(Skin, "Pagebody", Utils.UBB(ConfigDt.Rows(0)("pagebody")))
        Skin = Utils.GetTag(Skin, "SiteName", ConfigDt.Rows(0)("name").ToString())
        Skin = Utils.GetTag(Skin, "SiteUrl", ConfigDt.Rows(0)("url").ToString())
        Skin = Utils.GetTag(Skin, "Now", Now().ToString("M-d h:m"))
        Utils.Echo(Skin)
        ConfigDt.Dispose()
    End Sub
End Class
