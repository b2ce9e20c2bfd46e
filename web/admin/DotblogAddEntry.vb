Imports System.Web.UI.WebControls
Imports DotblogWebData
Imports DotblogReplaceString
Imports DotblogBlogSecurity
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Web
Imports System.Globalization


''' <summary>
''' Page for writing an entry. Page_Load checks the author's cookies and fills the categories.
''' Preview renders the text and shows the submit button. btn_Click stores the entry and can send a
''' trackback.
''' </summary>
Public Class DotblogAddEntry
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filled from lblAuthor at submit, which Page_Load set from the qAuthor cookie.
    ''' </summary>
    Public strAuthor As String
    Public oData As New DotblogWData()
    Public oReplace As New DotblogrString()


    Protected WithEvents lblAuthor As System.Web.UI.WebControls.Label
    Protected WithEvents txtTitle As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEntry As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtExt As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTB As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents btnPreview As System.Web.UI.WebControls.Button
    Protected WithEvents btnClear As System.Web.UI.WebControls.Button
    Protected WithEvents lblPText As System.Web.UI.WebControls.Label
    Protected WithEvents lblPings As System.Web.UI.WebControls.Label
    Protected WithEvents lblErr As System.Web.UI.WebControls.Label
    Protected WithEvents lblPing As System.Web.UI.WebControls.Label
    Protected WithEvents lblPreview As System.Web.UI.WebControls.Label
    Protected WithEvents lblTB As System.Web.UI.WebControls.Label
    Protected WithEvents drdCategory As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkTop As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkDraft As System.Web.UI.WebControls.CheckBox

    ''' <summary>
    ''' Returns the highest datEntryID as text, or "" when datEntry is empty. TOP 1 limits the loop
    ''' to one row at most.
    ''' </summary>
    Public Function GetID() As String

        Dim strEntryID As String = ""

        oData.SQLString = "SELECT TOP 1 datEntryID FROM datEntry ORDER BY datEntryID Desc"
        oData.OpenBasicReader()

        While oData.dtrWD.Read()
            strEntryID = CType(oData.dtrWD("datEntryID"), String)
        End While

        oData.CloseBasicReader()

        Return strEntryID

    End Function


    ''' <summary>
    ''' Posts a form-encoded trackback to URL. The fields are the title, a fixed blog name, the
    ''' excerpt and a details link to the newest entry. The outcome is shown in lblTB.
    ''' </summary>
    Public Sub SendTrackBack(ByVal URL As String, ByVal Title As String, ByVal Excerpt As String)

        Dim myHttpWebRequest As HttpWebRequest
        Dim myHttpWebResponse As HttpWebResponse
        Dim responseReader As StreamReader
        Dim postOutput As String
        Dim byteData As Byte()
        Dim postStream As Stream
        Dim objEncoding As UTF8Encoding
        Dim strResponse As String

        'create request and set parameters
        myHttpWebRequest = WebRequest.Create(URL)
        myHttpWebRequest.Method = "POST"
        myHttpWebRequest.ContentType = "application/x-www-form-urlencoded"

        'set trackback data
        postOutput = "Title=" & Server.UrlEncode(Title) & "&blog_name=" & Server.UrlEncode("SolsaRa") & "&excerpt=" & Server.UrlEncode(Excerpt) & "&url=" & Server.UrlEncode("http://www.solsara.net/details.aspx?Entry=" + GetID())

        objEncoding = New UTF8Encoding()
        byteData = objEncoding.GetBytes(postOutput)
        ' The length is counted in UTF-8 bytes, not characters, so multi-byte text is measured
        ' correctly.
        myHttpWebRequest.ContentLength = byteData.Length

        'write the request
        postStream = myHttpWebRequest.GetRequestStream()
        postStream.Write(byteData, 0, byteData.Length)
        postStream.Close()

        'send request and get response
        myHttpWebResponse = myHttpWebRequest.GetResponse()
        Try
            responseReader = New StreamReader(myHttpWebResponse.GetResponseStream(), Encoding.ASCII)
            strResponse = responseReader.ReadToEnd()

            'an empty reply or the standard <error>0</error> status is a success
            If Len(strResponse) < 1 OrElse InStr(strResponse, "<error>0</error>") > 0 Then
                lblTB.Text = "TrackBack Ping to " & Server.HtmlEncode(URL) & " was successful"
            Else
                lblTB.Text = "TrackBack Ping to " & Server.HtmlEncode(URL) & " failed for the following reason : " & Server.HtmlEncode(strResponse)
            End If
            lblTB.Visible = True
            responseReader.Close()
        Finally
            ' Closes the response even if reading the reply throws.
            myHttpWebResponse.Close()
        End Try

    End Sub


    Public Sub Page_Load()

        Dim oSecurity As New DotblogbSecurity()
        Dim grabText As String = Request.QueryString("text")
        Dim grablink As String = Request.QueryString("link_href")
        Dim strPassword As String
        Dim strName As String

        Try

            ' Runs on the first load only, so a postback keeps the category the user picked.
            If IsPostBack = False Then
                'Load list with categories
                oData.SQLString = "SELECT * FROM datCategory ORDER by ctItem ASC"
                oData.OpenBasicReader()
                drdCategory.DataSource = oData.dtrWD
                drdCategory.DataTextField = "ctItem"
                drdCategory.DataValueField = "datCategoryID"
                drdCategory.DataBind()
                oData.CloseBasicReader()

                'Select Uncategorised
                drdCategory.SelectedIndex = drdCategory.Items.IndexOf(drdCategory.Items.FindByValue("1"))

            End If

            ' Response.Redirect ends the response by throwing ThreadAbortException, so each failed
            ' check stops the page here.
            If Request.Cookies("qPassword") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            strName = Request.Cookies("qAuthor").Value
            strPassword = Request.Cookies("qPassword").Value

            If oSecurity.CheckUsers(strName, strPassword) = False Then
                Response.Redirect("default.aspx")
            End If

            lblAuthor.Text = strName

            'Do link
            If Len(grablink) > 0 Then
                ' Prefills the entry with an empty link and a quote from the text and link_href
                ' query values. Len of a missing value is 0, so this is skipped when link_href is
                ' absent.
                txtEntry.Text = "<a href=""" & grablink & """ target=""_blank""></a>" & vbCrLf & vbCrLf & _
                "<blockquote>" & grabText & "</blockquote>"
            End If

        Catch ex As System.Threading.ThreadAbortException
            ' Rethrows so that a redirect from the checks above is not caught below and sent to
            ' error.aspx.
            Throw
        Catch ex As Exception

            Response.Redirect("error.aspx")

        End Try

    End Sub

    ''' <summary>
    ''' The submit button becomes visible only through this handler, so an entry can be stored only
    ''' after a preview.
    ''' </summary>
    Sub btnPreviewClick(ByVal o As Object, ByVal e As EventArgs)

        Dim strText As String = txtEntry.Text
        Dim strExtend As String

        Try

            strText = oReplace.EnterPreview(strText)

            lblPText.Text = strText & "<br /><hr /><br />"
            If Len(txtExt.Text) > 0 Then
                strExtend = oReplace.EnterPreview(txtExt.Text)
                lblPText.Text = strText & "<br /><br />" & strExtend & "<br /><hr /><br />"
            End If

            lblPreview.Visible = True
            lblPText.Visible = True

            btnSubmit.Visible = True

        Catch ex As Exception

            lblErr.Text = "An error occured: " & ex.Message

        End Try

    End Sub


    ''' <summary>
    ''' Restores the form after a submit: hides the ping report and shows Preview again.
    ''' </summary>
    Sub btnClear_Click(ByVal o As Object, ByVal e As EventArgs)

        lblPings.Visible = False
        btnClear.Visible = False
        btnPreview.Visible = True
        lblErr.Visible = False

    End Sub


    Sub btn_Click(ByVal O As Object, ByVal e As EventArgs)

        Dim strTitle As String = txtTitle.Text
        Dim strEntry As String = txtEntry.Text
        Dim strExtend As String
        Dim datDate As DateTime = Now
        ' Read outside the Try, so a missing selection would throw here instead of showing in
        ' lblErr.
        Dim strCategory As String = drdCategory.SelectedItem.Value
        Dim intDraft As Integer = 0
        Dim intTop As Integer = 0
        Dim strTB As String = txtTB.Text


        If chkDraft.Checked = True Then
            intDraft = 1
        End If

        If chkTop.Checked = True Then
            intTop = 1
        End If


        Try

            lblErr.Visible = False

            strAuthor = lblAuthor.Text
            ' Round-trips the category through an invariant integer, so only digits reach the SQL:
            ' "7" stays "7", and non-numeric text throws into the Catch.
            strCategory = Integer.Parse(strCategory, NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)

            ' EnterText turns apostrophes into &#39;, so these values carry none into the quoted
            ' SQL literals. The author is escaped by doubling apostrophes instead.
            strTitle = oReplace.EnterText(strTitle)
            strEntry = oReplace.EnterText(strEntry)

            'add to database
            If Len(txtExt.Text) < 1 Then
                ' enExtended is left out when there is no extended text. The "s" format writes the
                ' date as yyyy-MM-ddTHH:mm:ss.
                oData.SQLString = "Insert into datEntry(enEntryTitle, enEntryText, enAuthor, enDate, enDatCategoryID, enTop, enDraft) " & _
                 "VALUES('" & strTitle & "', '" & strEntry & "', '" & strAuthor.Replace("'", "''") & "', '" & datDate.ToString("s") & "', " & strCategory & ", " & intTop & ", " & intDraft & ")"
            Else
                strExtend = oReplace.EnterText(txtExt.Text)
                oData.SQLString = "Insert into datEntry(enEntryTitle, enEntryText, enExtended, enAuthor, enDate, enDatCategoryID, enTop, enDraft) " & _
                 "VALUES('" & strTitle & "', '" & strEntry & "', '" & strExtend & "', '" & strAuthor.Replace("'", "''") & "', '" & datDate.ToString("s") & "', " & strCategory & ", " & intTop & ", " & intDraft & ")"
            End If

            oData.OpenParameterSet()
            oData.ExecuteDataUpdater()

            ' Runs only after the insert succeeds; a failure skips to the Catch and leaves the
            ' typed text in place.
            txtEntry.Text = ""
            txtTitle.Text = ""
            txtExt.Text = ""
            txtTB.Text = ""
            chkDraft.Checked = False
            chkTop.Checked = False

            btnSubmit.Visible = False
            lblPreview.Visible = False
            btnPreview.Visible = False
            btnClear.Visible = True
            lblPText.Text = ""
            lblPText.Visible = False
            lblPings.Visible = True

            ' Needs more than one character. The title and excerpt are the EnterText forms, so
            ' they carry &#39; and "<br />". Left keeps at most 255 characters.
            If Len(strTB) > 1 Then
                SendTrackBack(strTB, strTitle, Left(strEntry, 255))
            End If

        Catch ex As Exception

            lblErr.Visible = True
            lblErr.Text = "An error occured: " & ex.Message

        End Try

    End Sub


    ''' <summary>
    ''' Writes a script that opens a ping service in a new window. The URL is built from the
    ''' BlogName and BlogURL app settings without encoding.
    ''' </summary>
    Sub SendPingomatic()

        Dim PingO As String

        'ping pingomatic

        PingO = "http://pingomatic.com/ping/?title=" & System.Configuration.ConfigurationManager.AppSettings("BlogName") & "&blogurl=" & System.Configuration.ConfigurationManager.AppSettings("BlogURL") & "&chk_weblogscom=on&chk_blogs=on&chk_technorati=on&chk_feedburner=on&chk_syndic8=on&chk_newsgator=on&chk_feedster=on&chk_myyahoo=on&chk_pubsubcom=on&chk_blogdigger=on&chk_blogrolling=on&chk_blogstreet=on&chk_moreover=on&chk_weblogalot=on"

        Response.Write("<script language='javascript'>window.open('" & PingO & "');</script>")


    End Sub


End Class
