' Code-behind for a page that shows one blog entry with its comments and takes new comments.
' Page_Load picks the entry and binds its comments. Preview shows the cleaned comment and reveals
' the submit button. Submit cleans the fields, checks them against the blacklist and IP ban, and
' stores and e-mails the comment unless CheckDDupes finds a repeat. It then reloads the page. The
' shared Records object is reused by Page_Load and btnSubmit_Click, and each use sets SQLString
' before opening a reader or a parameter set.
Imports System.Web
Imports System.Web.UI.WebControls

Public Class DotblogDetailEntry
    Inherits System.Web.UI.Page

    Public strDate1 As DateTime
    Public strDate2 As DateTime
    Public pattern As String = "<(.|\n)*?>"
    Public StripTags As String
    Public EntryID As Integer
    Public EntryTitle As String
    Public EntryText As String
    Public ExtendedEntry As String
    Public Author As String
    Public PostDate As DateTime
    Public Records As DotblogWebData.DotblogWData = New DotblogWebData.DotblogWData
    Public oReplace As DotblogReplaceString.DotblogrString =  New DotblogReplaceString.DotblogrString
    

    Public Sub Page_Load()
        If Not IsPostBack AndAlso Not (Request.Cookies("cName") Is Nothing) Then
            ' Remembered cookie values fill the form on the first load; the TextBox encodes them.
            txtName.Text = Request.Cookies("cName").Value
        End If
        If Not IsPostBack AndAlso Not (Request.Cookies("cEmail") Is Nothing) Then
            txtEmail.Text = Request.Cookies("cEmail").Value
        End If
        If Not IsPostBack AndAlso Not (Request.Cookies("cURL") Is Nothing) Then
            txtUrl.Text = Request.Cookies("cURL").Value
        End If
        ' A missing "Entry" value converts to 0, which selects the newest entry. Text that is not
        ' a number makes the conversion throw.
        EntryID = CType(Request.QueryString("Entry"), Integer)
        If EntryID > 0 Then
            Records.SQLString = "SELECT * FROM datEntry WHERE datEntryID=" & EntryID
        Else
            Records.SQLString = "SELECT TOP 1 * FROM datEntry ORDER BY datEntryID DESC"
        End If

        Records.OpenBasicReader()
        While Records.dtrWD.Read
            Dim entryAge As Long
            ' DateDiff counts calendar-day boundaries. An entry posted 31 days ago gives 31 and
            ' closes the form, while one posted exactly 30 days ago stays open.
            entryAge = DateDiff(DateInterval.Day, CType(Records.dtrWD("enDate"), Date), Now)
            If entryAge > 30 Then
                lblText.Text = "Comments for this entry are closed."
                lblText.Visible = True
                txtName.Visible = False
                txtEmail.Visible = False
                txtUrl.Visible = False
                txtComment.Visible = False
                btnSubmit.Visible = False
                btnPreview.Visible = False
            End If
            ' The row's own ID replaces the query value, so when the newest entry was chosen from
            ' an ID of 0, the comment query and btnSubmit_Click still use the real ID.
            EntryID = CInt(Records.dtrWD("datEntryID"))
            EntryTitle = CStr(Records.dtrWD("enEntryTitle"))
            lblTitle.Text = EntryTitle
            EntryText = CStr(Records.dtrWD("enEntryText"))
            If Records.dtrWD("enExtended") IsNot DBNull.Value Then
                ExtendedEntry = CStr(Records.dtrWD("enExtended"))
            Else
                ' The literal text "Null" is stored instead of Nothing, so readers of
                ' ExtendedEntry must compare against that string.
                ExtendedEntry = "Null"
            End If    
            
            Author = CStr(Records.dtrWD("enAuthor"))
            PostDate = CType(Records.dtrWD("enDate"), Date)
        End While
        Records.CloseBasicReader()
        Records.SQLString = "SELECT * FROM datComments WHERE cmDatEntryID=" & EntryID
        Records.OpenBasicReader()
        ' The repeater binds straight to the open reader, so DataBind must run before
        ' CloseBasicReader.
        rptComments.DataSource = Records.DTRWD
        rptComments.DataBind()
        Records.CloseBasicReader()
    End Sub


    Public Sub btnSubmit_Click(ByVal o As Object, ByVal e As EventArgs)
        Dim cmnts As DotblogWebData.DotblogWData = New DotblogWebData.DotblogWData
        Dim iPAddress As String
        Dim Emailer As DotblogEmail.DotblogSend = New DotblogEmail.DotblogSend
        ' Each field goes through EnterText and later EnterComment, the same order
        ' btnPreview_Click uses, so the stored text matches the preview.
        Dim strComment As String = oReplace.EnterText(txtComment.Text)
        Dim strEMail As String
        Dim strName As String = oReplace.EnterText(txtName.Text)
        strEMail = oReplace.EnterText(txtEmail.Text)
        Dim strURL As String = oReplace.EnterText(txtUrl.Text)
        Dim strTitle As String = lblTitle.Text

        iPAddress = Request.userhostAddress

        'ASP.NET basic validation, server side
        If Not Page.IsValid Then
            Exit Sub
        End If

        strComment = oReplace.EnterComment(strComment)
        strName = oReplace.EnterComment(strName)
        strUrl = oReplace.EnterComment(strURL)
        strEMail = oReplace.EnterComment(strEmail)

        ' Or does not short-circuit, so every check runs. Any single match blocks the comment.
        If Emailer.CheckBlacklist(strComment) Or Emailer.CheckBlacklist(strName) Or Emailer.CheckBlacklist(strEmail) Or Emailer.CheckIP(iPAddress) Or Emailer.CheckBlacklist(strURL) = True Then
            lblText.Text = "You have attempted to enter a comment using a blacklisted term, or your IP Address has been banned.  Your comment cannot be saved until the offending term has been eliminated, or the IP Address ban has been lifted by a blog administrator."
        Else
            ' A comment shorter than 2 characters after replacement ends the handler with no
            ' message.
            If Len(strComment) < 2 Then Exit Sub
            If chkRemember.Checked Then
                ' The cookies keep the raw textbox values, not the cleaned ones, and last 999
                ' days.
                Response.Cookies("cName").Value = txtName.Text
                Response.Cookies("cName").Expires = DateTime.Now.AddDays(999)
                Response.Cookies("cEmail").Value = txtEmail.Text
                Response.Cookies("cEmail").Expires = DateTime.Now.AddDays(999)
                Response.Cookies("cURL").Value = txtUrl.Text
                Response.Cookies("cURL").Expires = DateTime.Now.AddDays(999)
            End If

            ' For a duplicate, nothing is stored or e-mailed, but the page still reloads below.
            If CheckDDupes(EntryID, iPAddress, strComment) Then
            Else
                Records.SQLString = "INSERT INTO datComments(cmName, cmEmail, cmURL, cmComment, cmDatEntryID, cmIPAddress) VALUES(@Name, @Email, @URL, @Comment, @ID, @IP)"
                ' The parameter set must be opened before parameters are added, and
                ' ExecuteDataUpdater runs the insert.
                Records.OpenParameterSet()
                Records.adocWD.Parameters.AddWithValue("@Name", strName)
                Records.adocWD.Parameters.AddWithValue("@Email", strEmail)
                Records.adocWD.Parameters.AddWithValue("@URL", strURL)
                Records.adocWD.Parameters.AddWithValue("@Comment", strComment)
                Records.adocWD.Parameters.AddWithValue("@ID", EntryID)
                Records.adocWD.Parameters.AddWithValue("@IP", iPAddress)
                Records.ExecuteDataUpdater()
                Emailer.SendComment(strEMail, strName, strComment, strURL, entryID, strTitle, iPAddress)
            End If
            ' Page_Load rebinds the list so the new comment appears. Because this is a postback,
            ' the cookie values are not reloaded.
            Page_Load()
            txtComment.Text = ""
            lblText.Text = ""
            lblText.Visible = False
            ' Hiding the button means a further comment needs a new preview, which is what shows
            ' the button again.
            btnSubmit.Visible = False
        End If
    End Sub

    Public Sub btnPreview_Click(ByVal o As Object, ByVal e As EventArgs)
        Dim oreplaces As DotblogReplaceString.DotblogrString = New DotblogReplaceString.DotblogrString
        Dim strPreview As String = oReplaces.enterText(txtComment.Text)
        If Not Page.IsValid Then
            Exit Sub
        End If
        strPreview = oreplaces.enterComment(strPreview)

        ' The cleaned comment is shown in the label with a rule as separator.
        lblText.Text = strPreview & "<br /><hr /><br />"

        lblPreview.Visible = True
        lblText.Visible = True
        btnSubmit.Visible = True
    End Sub

    Public Function CheckDDupes(ByVal Entry As Integer, ByVal IP As String, ByVal UserComment As String) As Boolean

        'Function checks to see if user has previously attempted to submit a comment.  If a match is found, the function returns "true" meaning there IS a duplicate.
        Dim Records As DotblogWebData.DotblogWData = New DotblogWebData.DotblogWData
        CheckDDupes = False
        ' Single quotes in the IP are doubled for the SQL text.
        Records.SQLString = "SELECT cmComment, cmDatEntryID, cmIPAddress FROM datComments WHERE cmDatEntryID=" & Entry & " AND cmIPAddress='" & Replace(IP, "'", "''") & "'"
        Records.OpenBasicReader()
        While Records.dtrWD.Read()
            ' The comparison is against the processed text, since stored comments went through the
            ' same replacements. The loop reads every row, and any match makes the result True.
            If Records.dtrWD("cmComment") = UserComment Then CheckDDupes = True
        End While
        Records.CloseBasicReader()
    End Function
End Class
