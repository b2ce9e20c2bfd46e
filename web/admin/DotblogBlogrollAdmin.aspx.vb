Imports System.Web.UI.WebControls
Imports DotblogBlogSecurity
Imports DotblogWebData
Public Class DotblogBlogrollAdmin
    Inherits System.Web.UI.Page

    Public oData As New DotblogWebData.DotblogWData
    Public oLogin As New DotblogBlogSecurity.DotblogbSecurity

    Protected WithEvents txtName As TextBox
    Protected WithEvents txtURL As TextBox
    Protected WithEvents btnAdd As Button
    Protected WithEvents rptBlogs As Repeater
    Protected WithEvents lblErr As Label

    ''' <summary>
    ''' Sends the visitor to default.aspx unless both login cookies exist and the stored author and
    ''' password pass the credential check, then lists blogroll entries sorted by name.
    ''' </summary>
    Sub Page_Load()

        Try
            'Check to see if cookie exists
            If Request.Cookies("qPassword") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            ' Both cookies are known to exist here, because a redirect ends the request before
            ' this point.
            Dim sName As String = Request.Cookies("qAuthor").Value
            Dim sPassword As String = Request.Cookies("qPassword").Value
            Dim blnCheck As Boolean = oLogin.CheckUsers(sName, sPassword)

            If blnCheck = False Then
                Response.Redirect("default.aspx")
            End If

            oData.SQLString = "SELECT * FROM datBlogroll ORDER BY brBlogName ASC"
            oData.OpenBasicReader()
            ' The repeater is bound while the reader is open, so binding must finish before the
            ' reader is closed.
            rptBlogs.DataSource = oData.dtrWD
            rptBlogs.DataBind()
            oData.CloseBasicReader()

        Catch ex As System.Threading.ThreadAbortException
            ' Response.Redirect ends the request by raising ThreadAbortException, so it is
            ' rethrown here rather than turned into a redirect to error.aspx.
            Throw
        Catch ex As System.Exception
            Response.Redirect("error.aspx")
        End Try

    End Sub

    Sub btnAdd_Click(o As Object, e As EventArgs)

        Dim sURL As String = txtURL.Text
        Dim sName As String = txtName.Text

        Try
            If Page.IsValid Then
                ' Doubling apostrophes keeps quoted text inside the SQL literal, so "O'Brien" is
                ' sent as 'O''Brien'.
                oData.SQLString = "INSERT INTO datBlogroll(brBlogName, brURL) VALUES('" & sName.Replace("'", "''") & "', '" & sURL.Replace("'", "''") & "')"
                oData.OpenParameterSet()
                oData.ExecuteDataUpdater()
                txtURL.Text = ""
                txtName.Text = ""
            End If
            ' Runs again after the insert, or after failed validation, so the login is rechecked
            ' and the list is rebound with the current rows.
            Page_Load()
        Catch ex As System.Exception
            lblErr.Text = ("An error occured: " & ex.Message)
        End Try

    End Sub

End Class
