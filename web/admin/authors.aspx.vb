Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Admin page that lists authors: each load requires qAuthor and qPassword cookies that pass
''' CheckUsers, otherwise sending the browser to default.aspx, then binds the rows of vwGetAuthors
''' to the repeater, with any other failure sent to error.aspx.
''' </summary>
Public Class DotblogAuthorList
    Inherits System.Web.UI.Page

    Protected WithEvents lblUser As System.Web.UI.WebControls.Label
    Protected WithEvents lblPass As System.Web.UI.WebControls.Label
    Protected WithEvents lblErr As System.Web.UI.WebControls.Label
    Protected WithEvents btnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents rptUsers As System.Web.UI.WebControls.Repeater

    Sub Page_Load()

        Dim clWD As New DotblogWebData.DotblogWData
        Dim djbsecurity As New DotblogBlogSecurity.DotblogbSecurity

        Try

            ' Response.Redirect ends the request by throwing ThreadAbortException, so a failed
            ' check stops the steps below from running.
            If Request.Cookies("qPassword") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            Dim strCookieAuth As String
            Dim strCookiePass As String

            strCookieAuth = Request.Cookies("qAuthor").Value
            strCookiePass = Request.Cookies("qPassword").Value

            If Not (djbsecurity.CheckUsers(strCookieAuth, strCookiePass)) Then
                Response.Redirect("default.aspx")
            End If

            ' The name comes from a client cookie, so it is HTML-encoded before display, and the
            ' password is only shown masked.
            lblUser.Text = HttpUtility.HtmlEncode(strCookieAuth)
            lblPass.Text = "********"

            clWD.SQLString = "SELECT * FROM vwGetAuthors"

            ' The repeater reads straight from the open reader, so the reader must be closed only
            ' after DataBind.
            clWD.OpenBasicReader()

            rptUsers.DataSource = clWD.dtrWD
            rptUsers.DataBind()

            clWD.CloseBasicReader()

        Catch ex As System.Threading.ThreadAbortException

            ' Rethrown so the abort raised by the redirects above isn't turned into a redirect to
            ' error.aspx.
            Throw

        Catch e As Exception

            Response.Redirect("error.aspx")

        End Try

    End Sub

    Sub btnAdd_Click(ByVal O As Object, ByVal E As EventArgs)

        Response.Redirect("addAuthor.aspx")

    End Sub

End Class
