Imports DotblogWebData.DotblogWData
Imports DotblogBlogSecurity.DotblogbSecurity

Public Class DotblogAdminEditComments
    Inherits System.Web.UI.Page

    '注意: 下一行はデザイナーで必要です。
    'コードをデザイナーで変更しないでください。
    Protected WithEvents rptEntries As System.Web.UI.WebControls.Repeater
    Protected WithEvents lblErr As System.Web.UI.WebControls.Label
    Public strAuthor As String
    Public oData As New DotblogWebData.DotblogWData() '// DOTBLOG CODE
    Public oLogin As New DotblogBlogSecurity.DotblogbSecurity() ' // DOTBLOG CODE
    Public strID As String '// DATABASE ID'

    Sub Page_Load()
        Try

            If Request.Cookies("qPassword") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            ' This local hides the public strAuthor field, so the cookie value is used only within
            ' this method and the field is not set here.
            Dim strAuthor As String
            Dim strPassword As String

            strAuthor = Request.Cookies("qAuthor").Value
            strPassword = Request.Cookies("qPassword").Value

            ' Both cookies must be present and CheckUsers must accept the pair; otherwise the user
            ' is sent back to default.aspx.
            If Not (oLogin.CheckUsers(strAuthor, strPassword)) Then
                Response.Redirect("default.aspx")
            End If

            strID = Request.QueryString("Entry")

            Dim intID As Integer
            ' An Entry value such as "7" parses to 7, while a missing or non-numeric value fails
            ' and redirects.
            If Not Integer.TryParse(strID, intID) Then
                Response.Redirect("default.aspx")
            End If

            ' The query is built from the parsed integer, not the raw query string, so Entry=7
            ' yields "...WHERE cmDatEntryID=7".
            oData.SQLString = "SELECT * FROM datComments WHERE cmDatEntryID=" & intID.ToString()
            oData.OpenBasicReader()

            rptEntries.DataSource = oData.dtrWD
            rptEntries.DataBind()

            ' DataBind reads the open reader, so the reader is closed only after binding.
            oData.CloseBasicReader()

        Catch ex As Exception
            ' Any failure during loading also sends the user to default.aspx.
            Response.Redirect("default.aspx")
        End Try

    End Sub

End Class
