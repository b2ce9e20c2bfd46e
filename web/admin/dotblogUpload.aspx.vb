Imports System
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.io
Imports System.Configuration

Public Class DotblogFileUpload
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Security object used for the credential check in both handlers and for the permission level
    ''' in Upload_Click.
    ''' </summary>
    Public oLogin As New DotblogBlogSecurity.DotblogbSecurity
    Protected WithEvents txtFolder As System.Web.UI.WebControls.TextBox
    Protected WithEvents MyFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents btnUpload As System.Web.UI.WebControls.Button
    Protected WithEvents lblErr As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Any request without both cookies, or whose author and password pair fails CheckUsers, is
    ''' sent back to default.aspx before the page renders.
    ''' </summary>
    Sub Page_Load()
        Try
            Dim stUser, stPass As String
            'Error checking to see if supervisor is Logged on
            If Request.Cookies("qPassword") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            'Declaring values inside Cookie
            stUser = Request.Cookies("qAuthor").Value
            stPass = Request.Cookies("qPassword").Value

            'Checking password
            If oLogin.CheckUsers(stUser, stPass) = False Then
                Response.Redirect("default.aspx")
            End If
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Response.Redirect("error.aspx")
        End Try
    End Sub

    Sub Upload_Click(ByVal Sender As Object, ByVal e As EventArgs)
        Dim stFilePath As String = ConfigurationManager.AppSettings("RootFilePath")
        Dim FN As String
        Dim FullPath As String
        Dim stFolder As String
        Dim stPass As String
        Dim stUser As String
        Dim intPerms As Integer

        ' Path.GetFileName keeps only the last segment of the client path, e.g. "C:\pics\a.jpg"
        ' becomes "a.jpg".
        FullPath = MyFile.PostedFile.FileName
        FN = Path.GetFileName(FullPath)

        Try
            If Request.Cookies("qPassword") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            stUser = Request.Cookies("qAuthor").Value
            stPass = Request.Cookies("qPassword").Value

            If oLogin.CheckUsers(stUser, stPass) = False Then
                Response.Redirect("default.aspx")
            End If

            ' Levels 1 and 2 are sent to permissions.aspx; every other level may upload.
            intPerms = oLogin.CheckPermissions(stUser)

            Select Case intPerms
                Case 1, 2
                    Response.Redirect("permissions.aspx?Case=3")
                Case Else
                    ' An empty folder saves straight into the root; otherwise a separator is
                    ' appended, so root "C:\files\", folder "img" and file "a.jpg" give
                    ' "C:\files\img\a.jpg".
                    If Len(txtFolder.Text) < 1 Then
                        stFolder = ""
                    Else
                        stFolder = txtFolder.Text & Path.DirectorySeparatorChar
                    End If

                    ' GetFullPath resolves ".." segments, so folder "..\x" becomes "C:\x\a.jpg",
                    ' which IsInsideRoot rejects and the catch shows as an error.
                    Dim stTarget As String = Path.GetFullPath(stFilePath & stFolder & FN)
                    If Not IsInsideRoot(stFilePath, stTarget) Then
                        Throw New ArgumentException("The folder is not valid.")
                    End If

                    MyFile.PostedFile.SaveAs(stFilePath & stFolder & FN)
                    lblErr.Text = "Your file uploaded sucessfully at server."
            End Select
        Catch Exc As Exception
            ' All failures, including a rejected folder, end up as the message text on the page.
            lblErr.Text = "An Error occured: " & Exc.Message
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when the target begins with the root, ignoring case, and is strictly
    ''' longer, so the root itself does not count.
    ''' </summary>
    Private Function IsInsideRoot(ByVal stRoot As String, ByVal stTarget As String) As Boolean
        Dim stBase As String
        Dim stSep As String = Path.DirectorySeparatorChar.ToString()
        ' An empty root falls back to the process's current directory.
        If String.IsNullOrEmpty(stRoot) Then
            stBase = Directory.GetCurrentDirectory()
        Else
            stBase = Path.GetFullPath(stRoot)
        End If
        ' A trailing separator is added only when the root is empty or was given with one.
        If String.IsNullOrEmpty(stRoot) OrElse stRoot.EndsWith("\") OrElse stRoot.EndsWith("/") Then
            If Not stBase.EndsWith(stSep) Then
                stBase &= stSep
            End If
        End If
        Return stTarget.StartsWith(stBase, StringComparison.OrdinalIgnoreCase) AndAlso stTarget.Length > stBase.Length
    End Function

End Class
