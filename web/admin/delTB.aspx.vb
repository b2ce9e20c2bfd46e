Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotblogWebData
Imports DotblogBlogSecurity
''' <summary>
''' Confirmation page for deleting one trackback record. Page_Load requires the qAuthor and
''' qPassword cookies to pass oLogin.CheckUsers, sends permission levels 1 and 2 away, and shows the
''' TBID query value in lblID. btnYes_Click reads the id back from lblID rather than the query
''' string, deletes the matching datTrackback row and returns to trackbacks.aspx. btnNo_Click
''' returns there without deleting.
''' </summary>
Public Class DotblogTrackbackDelete

    Inherits System.Web.UI.Page
    Protected WithEvents lblID As Label
    Protected WithEvents btnYes As Button
    Protected WithEvents btnNo As Button
    Protected WithEvents lblErr As Label
    Public intPage As Integer
    Public oLogin As New DotblogBlogSecurity.DotblogbSecurity

    Public Sub Page_Load()

        Dim strID As String

        strID = Request.QueryString("TBID")

        Dim strPassword As String

        Dim strUser As String

        Dim intRel As Integer

        Try

            If Request.Cookies("qPassword") Is Nothing Then

                Response.Redirect("default.aspx")

            End If

            If Request.Cookies("qAuthor") Is Nothing Then

                Response.Redirect("default.aspx")

            End If

            strUser = Request.Cookies("qAuthor").Value()

            strPassword = Request.Cookies("qPassword").Value()

            If oLogin.CheckUsers(strUser, strPassword) = False Then

                Response.Redirect("default.aspx")

            End If

            intRel = oLogin.CheckPermissions(strUser)

            ' Values 1 and 2 both lead to the same Case=3 page; any other value lets the page
            ' render.
            Select Case intRel

                Case 1

                    Response.Redirect("permissions.aspx?Case=3")

                Case 2

                    Response.Redirect("permissions.aspx?Case=3")

            End Select

            lblID.Text = Server.HtmlEncode(strID)

        Catch ex As System.Threading.ThreadAbortException

            ' Response.Redirect ends the request by raising ThreadAbortException, so rethrowing it
            ' stops the general handler below from turning every redirect into error.aspx.
            Throw

        Catch ex As Exception

            Response.Redirect("error.aspx")

        End Try

    End Sub

    Public Sub btnNo_Click(ByVal o As [Object], ByVal e As System.EventArgs)

        Response.Redirect("trackbacks.aspx")

    End Sub

    Public Sub btnYes_Click(ByVal o As [Object], ByVal e As System.EventArgs)

        Dim myWebDataLayer As New DotblogWData()

        Try

            ' Long.Parse makes a non-numeric id throw before the query runs, so the catch shows
            ' that message in lblErr instead.
            myWebDataLayer.SQLString = "DELETE FROM datTrackback WHERE datTrackbackID = " + Long.Parse(lblID.Text).ToString()
            myWebDataLayer.OpenParameterSet()
            myWebDataLayer.ExecuteDataUpdater()

            Response.Redirect("trackbacks.aspx")

        Catch ex As Exception

            lblErr.Text = "An error occured: " + Server.HtmlEncode(ex.Message)

        End Try

    End Sub

End Class
