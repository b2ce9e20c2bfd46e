Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
''' <summary>
''' Page to edit Comments
''' </summary>
Public Class DotblogCommentEdit : Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shows the message text when the preview or submit handler fails.
    ''' </summary>
    Protected WithEvents lblErr As System.Web.UI.WebControls.Label
    Public strAuthor As String
    'Last visited page
    Public intPage As Integer
    Protected WithEvents lblAuthor As System.Web.UI.WebControls.Label
    Protected WithEvents lblID As System.Web.UI.WebControls.Label
    Protected WithEvents lblEntry As System.Web.UI.WebControls.Label
    Protected WithEvents lblPText As System.Web.UI.WebControls.Label
    Protected WithEvents txtEntry As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Read from the query string on every request, including postbacks, so btn_Click can still
    ''' send the user back to this entry's comment list.
    ''' </summary>
    Public strEntry As String
    'Current Comment
    Public strComment As String
    'Replace special text with special formatting
    Public oReplace As New DotblogReplaceString.DotblogrString
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents btnPreview As System.Web.UI.WebControls.Button
    Public oData As New DotblogWebData.DotblogWData

    ''' <summary>
    ''' Runs on every request before the button handlers, so the login and permission checks below
    ''' guard both of them too.
    ''' </summary>
    Sub Page_Load()
        Dim oSecurity As New DotblogBlogSecurity.DotblogbSecurity
        Dim intValue As Integer
        Dim strUser, strPassword As String
        Dim strTemp As String
        Try
            'Assign Entry variable
            strEntry = Request.QueryString("Entry")
            strComment = Request.QueryString("Comment")
            'Retrieve user name and password from cookie
            'If no cookie, redirect to login page
            If Request.Cookies("qPassword") Is Nothing Then
                Response.Redirect("default.aspx")
            End If
            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If
            strUser = Request.Cookies("qAuthor").Value
            strPassword = Request.Cookies("qPassword").Value

            'Check password
            If oSecurity.CheckUsers(strUser, strPassword) = False Then
                Response.Redirect("default.aspx")
            End If
            'Check security permission before letting user enter page
            intValue = oSecurity.CheckPermissions(strUser)
            ' A permission value of 1 sends the user to the permissions page with Case=1; any
            ' other value is let through.
            If intValue = 1 Then
                Response.Redirect("permissions.aspx?Case=" & intValue)
            End If

            ' Fills the controls only on the first load, so text typed into the box survives a
            ' postback; btn_Click later reads the comment ID from lblID, which keeps its text
            ' across postbacks through view state.
            If IsPostBack = False Then
                'Get data from the comment for editing
                oData.SQLString = "SELECT * FROM datComments WHERE datCommentsID=" & CInt(strComment)
                oData.OpenBasicReader()
                Try
                    ' If no row matches, the labels and text box stay empty.
                    While oData.dtrWD.Read
                        lblAuthor.Text = oData.dtrWD("cmName")
                        lblID.Text = oData.dtrWD("datCommentsID")
                        lblEntry.Text = oData.dtrWD("cmDatEntryID")
                        strTemp = oData.dtrWD("cmComment")
                        ' The stored comment goes through GetText before editing, and the save
                        ' path runs EnterText on it again before writing.
                        strTemp = oReplace.GetText(strTemp)
                        txtEntry.Text = strTemp
                    End While
                Finally
                    ' Closes the reader even when reading a field throws.
                    oData.CloseBasicReader()
                End Try
            End If
        Catch localAbort As System.Threading.ThreadAbortException
            Throw
        Catch localException As Exception
            Response.Redirect("error.aspx")
        End Try

    End Sub
    ''' <summary>
    ''' Preview the testing for the Comment
    ''' </summary>
    Sub btnPreviewClick(ByVal o As Object, ByVal e As EventArgs)
        Dim myPost As String
        myPost = txtEntry.Text
        ' Formats the text the same way as the save does and shows it, then reveals the submit
        ' button.
        Try
            'Perform formatting
            myPost = oReplace.EnterText(myPost)
            lblPText.Text = myPost
            lblPText.Visible = True
            btnSubmit.Visible = True
        Catch localException As System.Exception
            lblErr.Text = "An error occured: " & localException.Message
        End Try
    End Sub
    ''' <summary>
    ''' Submit comment to System
    ''' </summary>
    Sub btn_Click(ByVal o As Object, ByVal e As EventArgs)
        Dim myPost As String
        myPost = txtEntry.Text
        Try
            'Perform formatting
            myPost = oReplace.EnterText(myPost)
            ' Single quotes are doubled so the comment stays inside the SQL string literal; the
            ' row is chosen by the ID kept in lblID.
            oData.SQLString = "UPDATE datComments SET cmComment = '" & Replace(myPost, "'", "''") & _
            "' WHERE datCommentsID = " & lblID.Text
            oData.OpenParameterSet()
            oData.ExecuteDataUpdater()
            ' Goes back to the comment list for the entry named in the query string.
            Response.Redirect("editcomments.aspx?Entry=" & strEntry)
        Catch localException As System.Exception
            lblErr.Text = "An error occured: " & localException.Message
        End Try
    End Sub


End Class
