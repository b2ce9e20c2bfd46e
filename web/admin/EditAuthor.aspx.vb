Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Public Class BravibexAuthorEdit
    Inherits System.Web.UI.Page

    Public oData As New DotblogWebData.DotblogWData

    Protected WithEvents lblErr As Label
    Protected WithEvents txtUser As TextBox
    Protected WithEvents lblRequired As Label
    Protected WithEvents txtEmail As TextBox
    Protected WithEvents txtPass As TextBox
    Protected WithEvents txtConf As TextBox
    Protected WithEvents valUser As RequiredFieldValidator
    Protected WithEvents valPass As RequiredFieldValidator
    Protected WithEvents valConf As RequiredFieldValidator
    Protected WithEvents valComp As CompareValidator
    Protected WithEvents valLevel As CompareValidator
    Protected WithEvents cboLevel As DropDownList
    Protected WithEvents btnAdd As Button
    Protected WithEvents lblID As Label
    Protected WithEvents chkSend As CheckBox

    Public Sub Page_Load()
        'Initialize Variables
        Dim oSecurity As New DotblogBlogSecurity.DotblogbSecurity
        ' The author ID comes only from the AuthID query string; a missing parameter gives
        ' Nothing, and Len(Nothing) is 0, so the check below also catches it.
        Dim ID As String = Request.QueryString("AuthID")
        Try
            If Len(ID) < 1 Then 'Check for ID
                Response.Redirect("permissions.aspx?Case=7")
            End If
            If Request.Cookies("qPassword") Is Nothing Then 'Check for Password
                Response.Redirect("default.aspx")
            End If
            If Request.Cookies("qAuthor") Is Nothing Then 'Check for Author
                Response.Redirect("default.aspx")
            End If
            Dim pass, author As String
            author = Request.Cookies("qAuthor").Value
            pass = Request.Cookies("qPassword").Value
            If Not oSecurity.CheckUsers(author, pass) Then 'Check User Name and Password
                Response.Redirect("default.aspx")
            End If
            ' Only a permission level of exactly 3 may edit authors; levels 1 and 2 go to the
            ' permissions page with Case=6.
            If oSecurity.CheckPermissions(author) <> 3 Then 'Check Permissions
                Response.Redirect("permissions.aspx?Case=6")
            End If
            ' The ID is kept in the label so that btnAdd_Click can read it back on postback
            ' through pID.
            lblID.Text = ID
            'All checks done
            'Fill Combo Box
            If Page.IsPostBack = False Then
                cboLevel.Items.Add(New ListItem("Select One", 0))
                cboLevel.Items.Add(New ListItem("Contributor", 1))
                cboLevel.Items.Add(New ListItem("Editor", 2))
                cboLevel.Items.Add(New ListItem("Manager", 3))
                ' CInt makes the ID numeric before it enters the SQL; a value such as "abc" throws
                ' and lands on error.aspx.
                oData.SQLString = "SELECT * from datAuthor WHERE datAuthorID=" & CInt(ID)
                oData.OpenBasicReader()
                Dim tmpLevel As Integer
                While oData.dtrWD.Read
                    txtUser.Text = oData.dtrWD.Item("auAuthor")
                    txtPass.Text = oData.dtrWD.Item("auPassword")
                    txtConf.Text = oData.dtrWD.Item("auPassword")
                    tmpLevel = oData.dtrWD.Item("auLevel")
                    ' FindByValue converts the level to text; a stored level outside 0 to 3
                    ' returns Nothing, so setting Selected throws and the user is sent to
                    ' error.aspx.
                    cboLevel.Items.FindByValue(tmpLevel).Selected = True
                    chkSend.Checked = oData.dtrWD.Item("auSend")
                    ' A NULL email shows as an empty box, which btnAdd_Click turns back into NULL
                    ' when saving.
                    If oData.dtrWD.Item("auEmail") IsNot DBNull.Value Then
                        txtEmail.Text = oData.dtrWD.Item("auEmail")
                    Else
                        txtEmail.Text = ""
                    End If
                End While
                oData.CloseBasicReader()
            End If
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Response.Redirect("error.aspx")
        End Try
    End Sub

    Public Sub btnAdd_Click(ByVal O As Object, ByVal e As EventArgs)
        Dim pAuth, pEmail, pPass, pID As String
        Dim nLevel, nSend As Integer
        pAuth = txtUser.Text
        pPass = txtPass.Text
        pEmail = txtEmail.Text
        ' A Boolean assigned to an Integer gives -1 for True and 0 for False, so a checked box
        ' stores -1 in auSend.
        nSend = chkSend.Checked
        nLevel = cboLevel.SelectedItem.Value
        pID = lblID.Text
        Try
            lblRequired.Visible = False
            ' The validators have already run by the time this click handler fires, so an invalid
            ' form just redisplays with its messages.
            If Not Page.IsValid Then Exit Sub
            ' Sending mail needs an address: if the box is checked but the email is empty,
            ' lblRequired is shown and nothing is saved.
            If chkSend.Checked AndAlso Len(pEmail) < 1 Then
                lblRequired.Visible = True
                Exit Sub
            End If
            If Len(pEmail) > 0 Then
                ' Each single quote in the text values is doubled, so a name like O'Neil becomes
                ' O''Neil inside the SQL literal.
                oData.SQLString = "UPDATE datAuthor SET auAuthor='" & _
                Replace(pAuth, "'", "''") & "', auPassword='" & _
                Replace(pPass, "'", "''") & "', auLevel=" & _
                nLevel & ", auSend=" & _
                nSend & ", auEmail='" & _
                Replace(pEmail, "'", "''") & "' WHERE datAuthorID=" & _
                CInt(pID)
            Else
                ' An empty email is written as NULL rather than an empty string, matching how
                ' Page_Load reads it back.
                oData.SQLString = "UPDATE datAuthor SET auAuthor='" & _
                Replace(pAuth, "'", "''") & "', auPassword='" & _
                Replace(pPass, "'", "''") & "', auLevel=" & _
                nLevel & ", auSend=" & _
                nSend & ", auEmail=NULL WHERE datAuthorID=" & _
                CInt(pID)
            End If
            oData.OpenParameterSet()
            oData.ExecuteDataUpdater()
            Response.Redirect("authors.aspx")
        Catch ex As Exception
            lblErr.Text = "An error occured: " & ex.Message
        End Try
    End Sub

End Class
