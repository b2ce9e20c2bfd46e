Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Web

Public Class DotblogCategoryEdit
    Inherits System.Web.UI.Page
    Public oData As New DotblogWebData.DotblogWData
    Public oLogin As New DotblogBlogSecurity.DotblogbSecurity
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents lblErr As System.Web.UI.WebControls.Label
    Protected WithEvents lblID As System.Web.UI.WebControls.Label
    Protected WithEvents lblOld As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Runs on every request, postbacks included, so lblID and lblOld are refreshed from the "cat"
    ''' query value before btnAdd_Click reads lblID.
    ''' </summary>
    Sub Page_Load()
        Dim strEditCat As String = Request.QueryString("cat")
        Try
            ' Response.Redirect ends the response by throwing ThreadAbortException, so the lines
            ' after a failed check don't run.
            If Request.Cookies("qPassword") Is Nothing Then
                Response.Redirect("default.aspx")
            End If
            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If
            Dim cookAuth As String = Request.Cookies("qAuthor").Value
            Dim cookPW As String = Request.Cookies("qPassword").Value
            If oLogin.CheckUsers(cookAuth, cookPW) = False Then
                Response.Redirect("default.aspx")
            End If

            lblID.Text = strEditCat
            ' Integer.Parse throws on a missing or non-numeric "cat" value, which the general
            ' catch turns into a redirect to error.aspx.
            oData.SQLString = "SELECT ctItem FROM datCategory WHERE datCategoryID = " & Integer.Parse(lblID.Text)
            oData.OpenBasicReader()
            ' If several rows match, the last one wins; with none, lblOld keeps its previous text.
            While oData.dtrWD.Read
                lblOld.Text = oData.dtrWD("ctItem")
            End While
            oData.CloseBasicReader()
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Response.Redirect("error.aspx")
        End Try
    End Sub

    Sub btnAdd_Click(ByVal o As Object, ByVal e As EventArgs)
        Dim strName As String = txtName.Text
        Dim strID As String = lblID.Text
        Try
            If Me.Page.IsValid = True Then
                ' Doubling each single quote keeps a name such as it's inside the SQL string
                ' literal; the ID is forced to an integer.
                oData.SQLString = "UPDATE datCategory SET ctItem = '" & Replace(strName, "'", "''") & "' WHERE datCategoryID = " & Integer.Parse(strID)
                oData.OpenParameterSet()
                oData.ExecuteDataUpdater()
            End If
            ' Reached whether or not validation passed, so an invalid form returns to the list
            ' without saving.
            Response.Redirect("categoryadmin.aspx")
        Catch ex As Exception
            lblErr.Text = "An error occured: " & ex.Message
        End Try
    End Sub

End Class
