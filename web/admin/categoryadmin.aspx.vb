Imports System.Web.UI.WebControls

''' <summary>
''' Lists every category by name, in alphabetical order, for an author whose login cookies pass the
''' security service's check; no permission level is checked here.
''' </summary>
Public Class DotblogCategoryAdmin
    Inherits System.Web.UI.Page

    Protected WithEvents rptCategories As Repeater
    Public oData As New DotblogWebData.DotblogWData
    Public oLogin As New DotblogBlogSecurity.DotblogbSecurity

    Sub Page_Load()
        ' Redirect ends the request, so the cookie values read on the next check are never
        ' missing.
        If Request.Cookies("qPassword") Is Nothing Or Request.Cookies("qAuthor") Is Nothing Then
            Response.Redirect("default.aspx")
        End If
        If oLogin.CheckUsers(Request.Cookies("qAuthor").Value, Request.Cookies("qPassword").Value) = False Then
            Response.Redirect("default.aspx")
        End If

        oData.SQLString = "SELECT datCategoryID, ctItem FROM datCategory ORDER BY ctItem ASC"
        oData.OpenBasicReader()
        rptCategories.DataSource = oData.dtrWD
        rptCategories.DataBind()
        oData.CloseBasicReader()
    End Sub

End Class
