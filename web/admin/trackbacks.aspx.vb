Imports DotblogWebData
Imports DotblogBlogSecurity

Public Class DotblogTrackbackList
    Inherits System.Web.UI.Page

    Public strAuthor As String
    Public intPage As Integer

    Public oData As New DotblogWData
    Public oLogin As New DotblogbSecurity

    Protected WithEvents lblPage As System.Web.UI.WebControls.Label
    Protected WithEvents btnPrevious As System.Web.UI.WebControls.Button
    Protected WithEvents btnNext As System.Web.UI.WebControls.Button
    Protected WithEvents lblErr As System.Web.UI.WebControls.Label
    Protected WithEvents rptEntries As System.Web.UI.WebControls.Repeater

    Public Sub Page_Load()

        Try

            ' A missing Page value converts to 0 and is treated as the first page. Text that is
            ' not a whole number throws and is caught below, which redirects to default.aspx.
            intPage = Request.QueryString("Page")

            ' A missing cookie, or credentials that CheckUsers rejects, sends the user back to
            ' default.aspx.
            If Request.Cookies("qPassword") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            Dim strAuthor As String = Request.Cookies("qAuthor").Value
            Dim strPassword As String = Request.Cookies("qPassword").Value

            If oLogin.CheckUsers(strAuthor, strPassword) = False Then
                Response.Redirect("default.aspx")
            End If

            ' Any value below 2, including 0 and negatives, is shown as page 1, where Previous is
            ' hidden.
            If intPage < 2 Then

                intPage = 1

                lblPage.Text = intPage
                btnPrevious.Visible = False

                ' The first page needs no paging arguments, so its 30 rows come straight from
                ' EditTrackbacks.
                oData.SQLString = "SELECT TOP 30 datEntryID, enEntryTitle FROM EditTrackbacks"

                oData.OpenBasicReader()

                rptEntries.DataSource = oData.dtrWD
                rptEntries.DataBind()

                oData.CloseBasicReader()

            Else
                lblPage.Text = intPage
                btnPrevious.Visible = True

                Dim pmRS As SqlClient.SqlParameter

                ' Later pages pass the same page size of 30 together with the requested page
                ' number.
                oData.OpenParameterSet()

                oData.adocWD.Connection = oData.ConnWD
                oData.adocWD.CommandText = "GetTrackbacks"
                oData.adocWD.CommandType = CommandType.StoredProcedure

                pmRS = oData.adocWD.CreateParameter()
                pmRS.ParameterName = "@PageSize"
                pmRS.Direction = ParameterDirection.Input
                pmRS.SqlDbType = SqlDbType.Int
                pmRS.Value = 30
                oData.adocWD.Parameters.Add(pmRS)

                pmRS = oData.adocWD.CreateParameter()
                pmRS.ParameterName = "@PageNumber"
                pmRS.Direction = ParameterDirection.Input
                pmRS.SqlDbType = SqlDbType.Int
                pmRS.Value = intPage
                oData.adocWD.Parameters.Add(pmRS)

                oData.OpenParameterReader()

                rptEntries.DataSource = oData.dtrWD
                rptEntries.DataBind()

                oData.CloseParameterReader()

            End If

        Catch ex As Exception
            Response.Redirect("default.aspx")
        End Try


    End Sub

    Public Sub btnNext_Click(ByVal o As Object, ByVal e As EventArgs)
        Try
            ' If the label holds "3", Next redirects to trackbacks.aspx?Page=4.
            intPage = lblPage.Text
            intPage += 1
            Response.Redirect("trackbacks.aspx?Page=" & intPage)
        Catch ex As Exception
            lblErr.Text = "An error occured: " & ex.Message
        End Try
    End Sub

    Public Sub btnPrevious_Click(ByVal o As Object, ByVal e As EventArgs)
        Try
            ' From page 2 this gives Page=1, which loads the first-page query again.
            intPage = lblPage.Text
            intPage -= 1
            Response.Redirect("trackbacks.aspx?Page=" & intPage)
        Catch ex As Exception
            lblErr.Text = "An error occured: " & ex.Message
        End Try
    End Sub
End Class
