Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class DotblogAuthorAdd
    Inherits System.Web.UI.Page

    Protected WithEvents lblErr As System.Web.UI.WebControls.Label
    Protected WithEvents txtUser As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPass As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtConf As System.Web.UI.WebControls.TextBox
    Protected WithEvents valUser As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents valPass As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents valConf As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents valComp As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents valLevel As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents cboLevel As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkSend As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents lblRequired As System.Web.UI.WebControls.Label

    Sub Page_Load()

        'Get security from the web service
        Dim Security As New DotblogBlogSecurity.DotblogbSecurity

        'USer name and password from the cookie
        Dim sUserid As String
        Dim sPassword As String

        Try
            'If the cookie is missing reroute to the login page
            If Request.Cookies("qPassword") Is Nothing Then Response.Redirect("default.aspx")
            If Request.Cookies("qAuthor") Is Nothing Then Response.Redirect("default.aspx")

            sUserid = Request.Cookies("qAuthor").Value
            sPassword = Request.Cookies("qPassword").Value

            'Check the user name and password, if no match then redirect
            If Security.CheckUsers(sUserid, sPassword) = False Then Response.Redirect("default.aspx")

            'Check the cookie level against the page
            'This page level is : 3
            If Security.CheckPermissions(sUserid) <> 3 Then Response.Redirect("permissions.aspx?Case=6")

            'Ok, display the page
            If Page.IsPostBack = False Then
                'ok load the combo with levels
                cboLevel.Items.Add(New ListItem("Select One", 0))
                cboLevel.Items.Add(New ListItem("Contributor", 1))
                cboLevel.Items.Add(New ListItem("Editor", 2))
                cboLevel.Items.Add(New ListItem("Manager", 3))
            End If

        Catch Abort As System.Threading.ThreadAbortException
            'Let the redirects above go through
            Throw
        Catch Exp As Exception
            Response.Redirect("error.aspx")
        End Try

    End Sub

    Sub btnAdd_Click(ByVal O As System.Object, ByVal e As System.EventArgs)
        Dim oData As New DotblogWebData.DotblogWData 'web service

        Dim sUserid As String
        Dim iLevel As Integer
        Dim sPassword As String
        Dim iSend As Integer
        Dim sEmail As String

        sUserid = txtUser.Text
        sPassword = txtPass.Text
        iLevel = CType(cboLevel.SelectedItem.Value, Integer)

        If chkSend.Checked = True Then
            iSend = -1
        Else
            iSend = 0
        End If
        sEmail = txtEmail.Text

        Try
            'Set up a label for an error message
            lblRequired.Visible = False

            'IF you got thius far everything is holding up with the other validation controls
            'Now check that the passwords match
            If Page.IsValid = True Then


                If chkSend.Checked = True AndAlso Len(sEmail) < 1 Then
                    'You asked them to send you info, but there's no address to send it to
                    lblRequired.Visible = True
                    Exit Sub
                End If

                'It seems ok, there is a name password and level
                If Len(sEmail) > 0 Then
                    'With an email address
                    oData.SQLString = "INSERT INTO datAuthor(auAuthor, auPassword, auLevel, auSend, auEmail) VALUES('" & Replace(sUserid, "'", "''") & "', '" & Replace(sPassword, "'", "''") & "', " & iLevel & ", " & iSend & ", '" & Replace(sEmail, "'", "''") & "')"
                Else
                    'WithOut an email address
                    oData.SQLString = "INSERT INTO datAuthor(auAuthor, auPassword, auLevel) VALUES('" & Replace(sUserid, "'", "''") & "', '" & Replace(sPassword, "'", "''") & "', " & iLevel & ")"
                End If

                'Make the update
                oData.OpenParameterSet()
                oData.ExecuteDataUpdater()

                'And back to the re posting we go...
                Response.Redirect("authors.aspx")

            End If

        Catch Exp As Exception
            lblErr.Text = "An error occured: " & Exp.Message
        End Try

    End Sub

End Class
