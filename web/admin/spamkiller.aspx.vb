Imports DotblogWebData
Imports DotblogBlogSecurity
Imports System.Web.UI.Webcontrols

''' <summary>
''' Lets a logged-in author find blog comments whose text contains a term, then delete every
''' matching comment after a confirmation step. Page_Load checks the login cookies and permission
''' level on every request and redirects away if they fail. ButtonClick lists the matches and shows
''' btnAll. DeleteAll_Click swaps btnAll for a Yes/No prompt, and btnYes_Click then deletes while
''' BtnNo_Click backs out. Search and delete build the same LIKE '%term%' pattern, so both act on
''' the same rows for a given term.
''' </summary>
Public Class DotblogSpamKiller
    Inherits System.Web.UI.Page

    Protected WithEvents txtTerm As TextBox
    Protected WithEvents btnSearch As Button
    Protected WithEvents btnAll As Button
    Protected WithEvents lblErr As Label
    Protected WithEvents rptEntries As Repeater
    Protected WithEvents lblConfirm As Label
    Protected WithEvents btnYes As Button
    Protected WithEvents btnNo As Button

    Public oData As DotblogWData = New DotblogWData
    Public oLogin As DotblogbSecurity = New DotblogbSecurity
    Public strTerm As String

    Sub btnYes_Click(ByVal o As Object, ByVal e As EventArgs)

        Try

            strTerm = txtTerm.Text
            ' The term is read from txtTerm when Yes is clicked. Single quotes are doubled so that
            ' it's becomes it''s inside the SQL literal.
            oData.SQLString = "DELETE FROM datComments WHERE cmComment LIKE '%" & strTerm.Replace("'", "''") & "%'"

            oData.OpenParameterSet()
            oData.ExecuteDataUpdater()

            ' Hiding the results and the prompt leaves only the search form, so the deleted rows
            ' are not shown again.
            txtTerm.Text = ""
            btnAll.Visible = False
            lblConfirm.Visible = False
            btnYes.Visible = False
            btnNo.Visible = False
            rptEntries.Visible = False

        Catch exc as Exception
            lblErr.text = "An error occured: " & exc.Message
        End Try

    End Sub

    Sub ButtonClick(ByVal o As Object, ByVal e As EventArgs)

        Try

            strTerm = txtTerm.Text
            oData.SQLString = "SELECT * FROM datComments WHERE cmComment LIKE '%" & strTerm.Replace("'", "''") & "%'"
            oData.OpenBasicReader()

            rptEntries.DataSource = oData.dtrWD
            rptEntries.DataBind()

            ' The reader is closed only after DataBind has taken its rows.
            oData.CloseBasicReader()
            rptEntries.Visible = True
            btnAll.Visible = True

        Catch exc as Exception
            lblErr.text = "An error occured: " & exc.Message
        End Try

    End Sub

    Sub BtnNo_Click(ByVal o As Object, ByVal e As EventArgs)

        Try
            ' Restores btnAll so the delete can be asked for again without searching again; the
            ' result list stays visible.
            btnAll.Visible = True
            lblConfirm.Visible = False
            btnYes.Visible = False
            btnNo.Visible = False

        Catch exc as Exception
            lblErr.text = "An error occured: " & exc.Message
        End Try

    End Sub

    Sub DeleteAll_Click(ByVal o As Object, ByVal e As EventArgs)

        Try

            ' While the prompt shows, only Yes or No can be chosen next.
            btnAll.Visible = False

            lblConfirm.Text = "This will delete <em>every</em> comment that uses an instance of """ & txtTerm.Text & """ anywhere the comment's text.  Are you sure you want to do this?"
            lblConfirm.Visible = True
            btnYes.Visible = True
            btnNo.Visible = True

        Catch exc as Exception
            lblErr.text = "An error occured: " & exc.Message
        End Try

    End Sub


    Sub Page_Load()

        Try

            Dim intCheck As Integer
            Dim strPassword As String
            Dim strAuthor As String

            ' Response.Redirect ends the request by raising ThreadAbortException, which the first
            ' Catch rethrows so that it does not become a redirect to error.aspx.
            If Request.Cookies("qPassword") is Nothing Then
                Response.Redirect("default.aspx")
            End If

            If Request.Cookies("qAuthor") is Nothing Then
                Response.Redirect("default.aspx")
            End If

            strAuthor = Request.Cookies("qAuthor").Value
            strPassword = Request.Cookies("qPassword").Value

            If oLogin.CheckUsers(strAuthor, strPassword) = False Then
                Response.Redirect("default.aspx")
            End If

            intCheck = oLogin.CheckPermissions(strAuthor)

            ' Values 1 and 2 both go to permissions.aspx; any other value lets the page load.
            Select Case intCheck

                Case 1
                    Response.Redirect("permissions.aspx?Case=5")
                Case 2
                    Response.Redirect("permissions.aspx?Case=5")
            End Select

        Catch exc as System.Threading.ThreadAbortException
            Throw
        Catch
            Response.Redirect("error.aspx")
        End Try

    End Sub

End Class
