Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotblogBlogSecurity

Public Class DotblogEntryDelete
    Inherits System.Web.UI.Page
    Public intPage As Integer

    Public oLogin As New DotblogBlogSecurity.DotblogbSecurity
    Protected WithEvents lblID As Label
    Protected WithEvents btnYes As Button
    Protected WithEvents btnNo As Button
    Protected WithEvents lblErr As Label
    Sub Page_Load()
        Dim blnCheck As Boolean
        Dim strEntry As String
        ' The raw Entry value is shown HTML-encoded in lblID, and btnYes_Click later reads the
        ' entry ID back from that label's text rather than from the query string.
        strEntry = Request.QueryString("Entry")
        Try
            lblID.Text = Server.HtmlEncode(strEntry)
            If Request.Cookies("qPassword") Is Nothing Then
                ' Response.Redirect ends the request by throwing ThreadAbortException, so later
                ' checks run only when both cookies exist.
                Response.Redirect("default.aspx")
            End If
            'Validates the users permissions

            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If
            Dim strName As String = Request.Cookies("qAuthor").Value
            Dim strPassword As String = Request.Cookies("qPassword").Value
            Dim intPerms As Integer

            blnCheck = oLogin.CheckUsers(strName, strPassword)
            If Not blnCheck Then
                Response.Redirect("default.aspx")
            End If
            intPerms = oLogin.CheckPermissions(strName)

            ' Permission levels 1 and 2 must also pass the per-entry check for this entry and
            ' author, while any other level skips it.
            Select Case intPerms

                Case 1
                    If Not oLogin.CheckUnitPermissions(strEntry, strName) Then
                        Response.Redirect("permissions.aspx?Case=" & intPerms)
                    End If
                Case 2
                    If Not oLogin.CheckUnitPermissions(strEntry, strName) Then
                        Response.Redirect("permissions.aspx?Case=" & intPerms)
                    End If

            End Select
        Catch ex As System.Threading.ThreadAbortException
            ' Rethrowing keeps the redirects above from being caught by the general handler and
            ' turned into a redirect to error.aspx.
            Throw
        Catch ex As Exception
            Response.Redirect("error.aspx")
        End Try

    End Sub

    Sub btnNo_Click(ByVal o As Object, ByVal e As EventArgs)
        ' Declining returns to edit.aspx without touching any data.
        Response.Redirect("edit.aspx")

    End Sub

    Sub btnYes_Click(ByVal o As Object, ByVal e As EventArgs)
        Dim myData As New DotblogWebData.DotblogWData

        Try
            Dim intEntryID As Integer
            ' For example, label text "42" parses to 42 and deletes that row, while "42abc" only
            ' shows the error. Because only a parsed Integer is concatenated, the SQL string holds
            ' nothing but digits.
            If Not Integer.TryParse(lblID.Text, intEntryID) Then
                lblErr.Text = "An error occured: Invalid entry ID."
                Return
            End If
            myData.SQLString = "DELETE FROM datEntry WHERE datEntryID = " & intEntryID
            myData.OpenParameterSet()
            myData.ExecuteDataUpdater()
            Response.Redirect("edit.aspx")
        Catch ex As Exception
            lblErr.Text = "An error occured: " & ex.Message()
        End Try
    End Sub
End Class
