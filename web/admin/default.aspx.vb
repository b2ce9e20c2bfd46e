Imports System.Web.UI.WebControls

''' <summary>
''' Signs an author in: if the security service accepts the typed name and password, both are stored
''' in the qAuthor and qPassword cookies that the other admin pages recheck on every load.
''' </summary>
Public Class DotblogLogin
    Inherits System.Web.UI.Page

    Protected WithEvents txtUser As TextBox
    Protected WithEvents txtPass As TextBox
    Protected WithEvents btnLogin As Button
    Protected WithEvents lblErr As Label

    Sub btnLogin_Click(ByVal o As Object, ByVal e As EventArgs)
        Dim oSecurity As New DotblogBlogSecurity.DotblogbSecurity

        If oSecurity.CheckUsers(txtUser.Text, txtPass.Text) Then
            Response.Cookies("qAuthor").Value = txtUser.Text
            Response.Cookies("qPassword").Value = txtPass.Text
            Response.Redirect("edit.aspx")
        Else
            lblErr.Text = "The user name or password is not right."
        End If
    End Sub

End Class
