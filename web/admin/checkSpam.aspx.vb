Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Data.SqlClient


''' <summary>
''' Confirmation page for deleting one comment. Page_Load checks access and shows the comment ID and
''' the term. btnYes deletes the comment whose ID is read back from lblID, and btnNo returns to
''' antispam.aspx.
''' </summary>
Public Class BravibexSpamDelete : Inherits System.Web.UI.Page

    Protected WithEvents lblID As Label
    Protected WithEvents lblTerm As Label
    Protected WithEvents btnYes As Button
    Protected WithEvents btnNo As Button
    Protected WithEvents lblErr As Label

  'BlogSecurity
  Public oLogin As New DotblogBlogSecurity.DotblogbSecurity
  ''' <summary>
  ''' Spam term from the query string, shown HTML-encoded in lblTerm; the delete does not use it.
  ''' </summary>
  Public strTerm As String

  Sub Page_Load()

      Dim strComment As String = Request.QueryString("Comment")
      Dim intPermis As Int32

    Try
      'Get Spam Term
      strTerm = Request.QueryString("Term")

      'Check Security
      If Request.Cookies("qPassword") Is Nothing Then
        Response.Redirect("default.aspx")
      End If
      If Request.Cookies("qAuthor") Is Nothing Then
        Response.Redirect("default.aspx")
      End If

      ' Response.Redirect ends the request by raising ThreadAbortException, so these reads run
      ' only when both cookies exist.
      Dim userName As String = Request.Cookies("qAuthor").Value
      Dim userPass As String = Request.Cookies("qPassword").Value

      If Not oLogin.CheckUsers(userName, userPass) Then
        Response.Redirect("default.aspx")
      End If
      ' Permission levels 1 and 2 are sent to permissions.aspx with Case=3; any other level
      ' reaches the confirmation display.
      intPermis = oLogin.CheckPermissions(userName)
      Select Case intPermis
        Case 1, 2 'Users, Domain Users
          'Send to Permissions page and warn them!
          Response.Redirect("permissions.aspx?Case=3")
      End Select
      ' The label carries the comment ID across the postback, because btnYes parses this label's
      ' text rather than the query string.
      lblID.Text = HttpUtility.HtmlEncode(strComment)
            lblTerm.Text = HttpUtility.HtmlEncode(strTerm)

        Catch tex As System.Threading.ThreadAbortException
            'Let the redirect complete
        Catch ex As Exception
            Response.Redirect("error.aspx")
        End Try
    End Sub

    Sub btnNo_Click(ByVal o As Object, ByVal e As EventArgs)
        Response.Redirect("antispam.aspx")
    End Sub

    Sub btnYes_Click(ByVal o As Object, ByVal e As EventArgs)
    Dim oData As New DotblogWebData.DotblogWData
    Dim lngID As Long
        Try
            ' A missing or non-numeric ID such as "abc" stops here with a message and deletes
            ' nothing; "42" gives lngID 42.
            If Not Long.TryParse(lblID.Text, lngID) Then
                lblErr.Text = "An error occured: invalid comment ID"
                Exit Sub
            End If

            'Send Delete the Comment !
            With oData
                ' lngID is a parsed Long, so only its digits and an optional minus sign reach the
                ' SQL text.
                .SQLString = "DELETE FROM datComments WHERE datCommentsID = " & lngID.ToString()
                .OpenParameterSet()
                .ExecuteDataUpdater()
            End With

    ' Returns to the spam list once the delete has run.
    Response.Redirect("antispam.aspx")
    Catch ex As Exception
        lblErr.Text = "An error occured: " & ex.Message
        End Try

    End Sub

End Class
