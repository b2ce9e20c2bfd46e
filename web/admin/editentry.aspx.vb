Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports DotblogWebData
Imports DotblogReplaceString
Imports DotblogBlogSecurity

Public Class DotblogEditEntry

	
	Inherits System.Web.UI.Page
	
	
	Protected WithEvents lblErr As System.Web.UI.WebControls.Label
	Protected WithEvents lblAuthor As System.Web.UI.WebControls.Label
	Protected WithEvents lblID As System.Web.UI.WebControls.Label
	Protected WithEvents txtTitle As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtEntry As System.Web.UI.WebControls.TextBox
	Protected WithEvents txtExt As System.Web.UI.WebControls.TextBox
	Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents btnPreview As System.Web.UI.WebControls.Button
    Protected WithEvents lblPText As System.Web.UI.WebControls.Label
    Protected WithEvents lblPreview As System.Web.UI.WebControls.Label
    Protected WithEvents drdCategory As System.Web.UI.WebControls.DropDownList
	Protected WithEvents chkTop As System.Web.UI.WebControls.CheckBox
	Protected WithEvents chkDraft As System.Web.UI.WebControls.CheckBox
	
	Public strAuthor As String
	Public oData As New DotblogWebData.DotblogWData
	Public oReplace As New DotblogReplaceString.DotblogrString
	Public strEntry As String
	

' <----
'*********************************************************************
'       Load Page and grab existing entry
'---******************************************************************---->
	Public Sub Page_Load()
		Dim strPassword, strUsername, strText, strExtended As String
        Dim intCase As Integer
        Dim objSecurity As New DotblogBlogSecurity.DotblogbSecurity
		
        ' Response.Redirect ends the request by throwing ThreadAbortException. That catch rethrows
        ' it so the general catch below does not turn every redirect into a jump to error.aspx.
        Try
			strEntry = Request.QueryString("Entry")
			If Request.Cookies("qPassword") Is Nothing then
				Response.Redirect("default.aspx")
			End If
			If Request.Cookies("qAuthor") Is Nothing then
				Response.Redirect("default.aspx")
			End If
			strUsername = Request.Cookies("qAuthor").Value
			strPassword = Request.Cookies("qPassword").Value
			If Not objSecurity.CheckUsers(strUsername, strPassword) then
				Response.Redirect("default.aspx")
			End If
			' A permission value of 1 sends the user to permissions.aspx with that value in the
			' query string, so the page goes to permissions.aspx?Case=1; any other value lets the
			' edit continue.
			intCase = objSecurity.CheckPermissions(strUsername)
			
			If intCase = 1 Then
				Response.Redirect("permissions.aspx?Case=" & intCase)
			End If
			' On postback the controls keep their posted values, so rebinding here would overwrite
			' the user's edits before the button handlers read them.
			If Not IsPostBack then
                ' oData holds one reader at a time, so each query sets SQLString, opens the reader
                ' and closes it before the next query is set.
                oData.SQLString = "SELECT * FROM datCategory ORDER by ctItem ASC"
                oData.OpenBasicReader()
                drdCategory.DataSource = oData.dtrWD
                drdCategory.DataTextField = "ctItem"
                drdCategory.DataValueField = "datCategoryID"
                drdCategory.DataBind()
                oData.CloseBasicReader()
                ' CInt throws if Entry is missing or not numeric, which lands in the general catch
                ' and redirects to error.aspx.
                oData.SQLString = "SELECT * FROM datEntry WHERE datEntryID=" & CInt(strEntry)
                oData.OpenBasicReader()
                ' If no row matches the ID, the loop body never runs and the form fields stay
                ' empty.
                While oData.dtrWD.Read
                    Dim strTitle As String
                    strTitle = oData.dtrWD("enEntryTitle")
                    txtTitle.Text = oReplace.GetText(strTitle)
                    lblAuthor.Text = oData.dtrWD("enAuthor")
                    lblID.Text = oData.dtrWD("datEntryID")
                    strText = oData.dtrWD("enEntryText")                        
                    ' A database Null in enExtended becomes an empty string, matching btn_Click,
                    ' which writes Null when the extended box is empty.
                    strExtended = CType(IIf(oData.dtrWD("enExtended").Equals(DBNull.Value), String.Empty, oData.dtrWD("enExtended")), String)
                    strText = oReplace.GetText(strText)
                    strExtended = oReplace.GetText(strExtended)
                    txtEntry.Text = strText
                    txtExt.Text = strExtended
                    ' Any nonzero flag checks the box; btn_Click stores these flags back as 0 or
                    ' 1.
                    If oData.dtrWD("enTop") <> 0 Then
                        chkTop.Checked = True
                    End If
                    If oData.dtrWD("enDraft") <> 0 Then
                        chkDraft.Checked = True
                    End If                               
                    ' If the stored category is not in the list, FindByValue gives Nothing and
                    ' IndexOf returns -1 for the selection.
                    drdCategory.SelectedIndex = drdCategory.Items.IndexOf(drdCategory.Items.FindByValue(oData.dtrWD("enDatCategoryID")))
                End While
                oData.CloseBasicReader()
            End If
		Catch ex as System.Threading.ThreadAbortException
			Throw
		Catch ex as Exception
			Response.Redirect("error.aspx")
		End Try
	End Sub
	
	''' <summary>
	''' Runs both text boxes through EnterPreview, stacks them into lblPText and reveals the preview
	''' labels and the submit button.
	''' </summary>
	Public Sub btnPreviewClick(ByVal o As Object, ByVal e As EventArgs)
		Dim strPreviewTop, strPreviewBottom As String
		strPreviewTop = oReplace.EnterPreview(txtEntry.text)
		Try
			' The extended part is added only when non-empty; main text "A" with no extended text
			' gives "A<br /><hr /><br />".
			If Len(txtExt.Text) <> 0  Then
				strPreviewBottom = oReplace.EnterPreview(txtExt.text)
				lblPText.Text = strPreviewTop & "<br /><br />" & strPreviewBottom & "<br /><hr /><br />"
			Else
				lblPText.Text = strPreviewTop & "<br /><hr /><br />"
			End If
			lblPreview.Visible = True
			lblPText.Visible = True
			btnSubmit.Visible = True
		Catch Ex as Exception
			lblErr.Text = "An error occured: " & Ex.Message
		End Try
    End Sub
	
	''' <summary>
	''' Rebuilds the entry row from the form and updates it by the ID held in lblID, which Page_Load
	''' set from the loaded row.
	''' </summary>
	Public Sub btn_Click(ByVal o As Object, ByVal e As EventArgs)
		Dim strEntryTitle, strEntryText, strEntCat, strExtended As String
        Dim intTopped, intDrafted As Integer
		
		strEntryTitle = oReplace.EnterText(txtTitle.Text)
		strEntryText = oReplace.EnterText(txtEntry.Text)
		strEntCat = drdCategory.SelectedItem.Value
		' Flags start at 0 and become 1 only when checked, so unchecking a box clears the stored
		' flag.
		intDrafted = 0
		intTopped = 0
		If chkDraft.Checked = True Then
            intDrafted = 1
        End If
		If chkTop.Checked = True Then
			intTopped = 1
        End If
		Try
			' The author comes from the label filled at load, not from the login cookie, so the
			' entry keeps its original author; single quotes are doubled for the SQL literal.
			strAuthor = lblAuthor.Text
			' An empty extended box stores Null rather than an empty string.
			If Len(txtExt.Text) < 1 Then
				odata.SQLString = "UPDATE datEntry SET enEntryTitle = '" & strEntryTitle & "', enEntryText = '" & strEntryText & _
					"', enAuthor = '" & Replace(strAuthor, "'", "''") & "', enExtended = Null, enDatCategoryID = " & CInt(strEntCat) & _
					", enTop = " & intTopped & ", enDraft = " & intDrafted & " WHERE datEntryID = " & CInt(lblID.Text)
			Else
				strExtended = oReplace.EnterText(txtExt.Text)
				odata.SQLString = "UPDATE datEntry SET enEntryTitle = '" & strEntryTitle & "', enEntryText = '" & strEntryText & _
					"', enAuthor = '" & Replace(strAuthor, "'", "''") & "', enExtended = '" & strExtended & "', enDatCategoryID = " & CInt(strEntCat) & _
					", enTop = " & intTopped & ", enDraft = " & intDrafted & " WHERE datEntryID = " & CInt(lblID.Text)
            End If
            ' Runs the UPDATE built above, then returns to edit.aspx.
            oData.OpenParameterSet()
            oData.ExecuteDataUpdater()
            Response.Redirect("edit.aspx")
        Catch Ex as Exception
            ' On failure the message is shown on the page and the form keeps the user's text.
            lblErr.Text = "An error occured: " & Ex.Message
        End Try
	End Sub
	
End Class
