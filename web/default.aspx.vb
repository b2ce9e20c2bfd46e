Imports System
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotblogWebData
Imports DotblogReplaceString
Imports DotblogEmail

''' <summary>
''' Shows one blog entry's title with its comments and lets visitors preview and post new ones.
''' Page_Load picks the entry from the Entry query value, or the newest entry, and hides the comment
''' form once the entry is more than 30 days old. btnPreview_Click shows the processed comment and
''' reveals the submit button. btnSubmit_Click processes each field, blocks blacklisted terms and
''' banned IPs, skips repeats found by CheckCDupes, then stores the comment, sends it by mail and
''' reruns Page_Load so the list includes it. EntryID is set by Page_Load on every request before
''' either click handler reads it.
''' </summary>
Public Class DotblogComment
    Inherits System.Web.UI.Page

    Public strDate1 As DateTime
    Public strDate2 As DateTime
    Public pattern As String = "<(.|\n)*?>"
    Public StripTags As String
    Public EntryID As Int32
    Public EntryTitle As String
    Public EntryText As String
    Public ExtendedEntry As String
    Public Author As String
    Public PostDate As DateTime
    Public oData As New DotblogWData

    Protected WithEvents txtComment As TextBox
    Protected WithEvents txtName As TextBox
    Protected WithEvents txtEmail As TextBox
    Protected WithEvents txtUrl As TextBox
    Protected WithEvents lblTitle As Label
    Protected WithEvents lblText As Label
    Protected WithEvents lblPreview As Label
    Protected WithEvents btnPreview As Button
    Protected WithEvents btnSubmit As Button
    Protected WithEvents rptComments As Repeater
    Protected WithEvents chkRemember As CheckBox

    Sub Page_Load()
        ' Prefills the name, email and URL only on first load, from the cookies btnSubmit_Click
        ' writes; on postback the typed values are kept.
        If Not IsPostBack AndAlso Not Request.Cookies("cName") Is Nothing Then
            txtName.Text = Request.Cookies("cName").Value
        End If
        If Not IsPostBack AndAlso Not Request.Cookies("cEmail") Is Nothing Then
            txtEmail.Text = Request.Cookies("cEmail").Value
        End If
        If Not IsPostBack AndAlso Not Request.Cookies("cURL") Is Nothing Then
            txtUrl.Text = Request.Cookies("cURL").Value
        End If
        ' A value of 0 or less selects the newest entry instead; text that is not a number makes
        ' CInt throw.
        EntryID = CInt(Request.QueryString("Entry"))
        If EntryID > 0 Then
            oData.SQLString = "SELECT datEntryID, enEntryTitle, enDate FROM datEntry WHERE datEntryID=" & EntryID
        Else
            oData.SQLString = "SELECT TOP 1 datEntryID, enEntryTitle, enDate FROM datEntry ORDER BY datEntryID DESC"
        End If
        oData.OpenBasicReader()
        While oData.dtrWD.Read()
            ' DateDiff counts day boundaries from the post date to now, and the week arguments
            ' don't affect a Day interval: an entry posted 31 days ago gives 31 > 30 and the form
            ' is hidden, while one posted 30 days ago stays open.
            If DateDiff(DateInterval.Day, CDate(oData.dtrWD("enDate")), Now, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) > 30 Then
                lblText.Text = "Comments for this entry are closed."
                lblText.Visible = True
                txtName.Visible = False
                txtEmail.Visible = False
                txtUrl.Visible = False
                txtComment.Visible = False
                btnSubmit.Visible = False
                btnPreview.Visible = False
            End If
            ' Reset from the row, so when the newest entry was chosen EntryID holds its real ID
            ' for the comment query and the insert; if no row matches, the parsed value stays and
            ' the title is left empty.
            EntryID = CInt(oData.dtrWD("datEntryID"))
            EntryTitle = CType(oData.dtrWD("enEntryTitle"), String)
            lblTitle.Text = EntryTitle
        End While
        oData.CloseBasicReader()

        ' EntryID is an integer, so only digits are joined into this query.
        oData.SQLString = "SELECT * FROM datComments WHERE cmDatEntryID=" & EntryID
        oData.OpenBasicReader()
        rptComments.DataSource = oData.dtrWD
        rptComments.DataBind()
        oData.CloseBasicReader()
    End Sub

    Sub btnSubmit_Click(ByVal o As Object, ByVal e As EventArgs)
        Dim DotblogrS As New DotblogrString
        Dim IP As String
        Dim Sender As New DotblogSend
        Dim tComment As String
        ' The fields are processed by EnterText here and by EnterComment after validation; the
        ' blacklist checks, the stored row and the mail all use these processed strings, not the
        ' raw text.
        tComment = DotblogrS.EnterText(txtComment.Text)
        Dim tName As String
        tName = DotblogrS.EnterText(txtName.Text)
        Dim tEmail As String
        tEmail = DotblogrS.EnterText(txtEmail.Text)
        Dim tURL As String
        tURL = DotblogrS.EnterText(txtUrl.Text)
        Dim EntryTitle As String
        EntryTitle = lblTitle.Text
        IP = Request.UserHostAddress

        If Page.IsValid = False Then
            Exit Sub
        End If

        Dim sqlInsert As String
        tComment = DotblogrS.EnterComment(tComment)
        tName = DotblogrS.EnterComment(tName)
        tEmail = DotblogrS.EnterComment(tEmail)
        tURL = DotblogrS.EnterComment(tURL)

        ' Or evaluates every check without short-circuiting; any single True blocks the save.
        If Sender.CheckBlacklist(tComment) = True Or Sender.CheckBlacklist(tName) = True Or Sender.CheckBlacklist(tEmail) = True Or _
            Sender.CheckIP(IP) = True Or Sender.CheckBlacklist(tURL) = True Then
            lblText.Text = "You have attempted to enter a comment using a blacklisted term, or your IP Address has been banned.  Your comment cannot be saved until the offending term has been eliminated, or the IP Address ban has been lifted by a blog administrator."
        Else
            ' The cookies keep the raw text box values, not the processed ones, and expire 999
            ' days from now.
            If chkRemember.Checked = True Then
                Response.Cookies("cName").Value = txtName.Text
                Response.Cookies("cName").Expires = DateTime.Now.AddDays(999)
                Response.Cookies("cEmail").Value = txtEmail.Text
                Response.Cookies("cEmail").Expires = DateTime.Now.AddDays(999)
                Response.Cookies("cURL").Value = txtUrl.Text
                Response.Cookies("cURL").Expires = DateTime.Now.AddDays(999)
            End If
            ' An exact repeat from the same IP on this entry is neither stored nor mailed, yet the
            ' form is still reset below as if it had been posted.
            If CheckCDupes(EntryID, IP, tComment) = False Then
                sqlInsert = "INSERT INTO datComments(cmName, cmEmail, cmURL, cmComment, cmDatEntryID, cmIPAddress) " & _
                            "VALUES(@Name, @Email, @URL, @Comment, @ID, @IP)"
                oData.SQLString = sqlInsert
                ' Parameters are added to adocWD between OpenParameterSet and ExecuteDataUpdater,
                ' so the comment text is passed as values rather than joined into the SQL.
                oData.OpenParameterSet()
                oData.adocWD.Parameters.AddWithValue("@Name", tName)
                oData.adocWD.Parameters.AddWithValue("@Email", tEmail)
                oData.adocWD.Parameters.AddWithValue("@URL", tURL)
                oData.adocWD.Parameters.AddWithValue("@Comment", tComment)
                oData.adocWD.Parameters.AddWithValue("@ID", EntryID)
                oData.adocWD.Parameters.AddWithValue("@IP", IP)
                oData.ExecuteDataUpdater()

                Sender.SendComment(tEmail, tName, tComment, tURL, EntryID, EntryTitle, IP)
            End If
            ' Rerunning Page_Load reloads the list with the new comment; the fields are not
            ' refilled from cookies because this is a postback.
            Page_Load()
            txtComment.Text = ""
            lblText.Text = ""
            lblText.Visible = False
            ' Hiding submit means another comment needs a fresh preview before it can be posted.
            btnSubmit.Visible = False
        End If
    End Sub

    Sub btnPreview_Click(ByVal o As Object, ByVal e As EventArgs)
        Dim DotblogrS As New DotblogrString
        Dim tComment As String
        tComment = DotblogrS.EnterText(txtComment.Text)

        If Page.IsValid = False Then
            Exit Sub
        End If

        tComment = DotblogrS.EnterComment(tComment)
        ' The processed comment is written into the label as-is, followed by a divider.
        lblText.Text = tComment & "<br /><hr /><br />"
        lblPreview.Visible = True
        lblText.Visible = True
        ' Preview is the step that makes the submit button visible.
        btnSubmit.Visible = True
    End Sub

    ''' <summary>
    ''' Returns True when any stored comment on this entry from the same IP equals the given text
    ''' exactly; it uses its own data object so the page's oData is not disturbed.
    ''' </summary>
    Function CheckCDupes(ByVal Entry As Integer, ByVal IP As String, ByVal UserComment As String) As Boolean
        Dim oData As New DotblogWData
        Dim IsMatch As Boolean = False
        oData.SQLString = "SELECT cmComment, cmDatEntryID, cmIPAddress FROM datComments " & _
                          "WHERE cmDatEntryID=" & Entry & " AND cmIPAddress='" & IP & "'"
        oData.OpenBasicReader()
        While oData.dtrWD.Read()
            If oData.dtrWD("cmComment") = UserComment Then
                IsMatch = True
            End If
        End While
        oData.CloseBasicReader()
        Return IsMatch
    End Function

End Class
