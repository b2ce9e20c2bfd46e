Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports DotblogBlogSecurity
Imports DotblogWebData

''' <summary>
''' Confirmation page for deleting one category; the category ID travels from the query string into
''' lblID, and the Yes button reads it back from there.
''' </summary>
Public Class BravibexCategoryDelete : Inherits Page
    Protected WithEvents lblID As Label
    Protected WithEvents btnYes As Button
    Protected WithEvents btnNo As Button
    Protected WithEvents lblErr As Label
    ''' <summary>
    ''' strID is filled from the "cat" query value in Page_Load and reused in the redirect after
    ''' deletion.
    ''' </summary>
    Public strAuthor, strID As String

    Public Sub Page_Load
        Dim intPermissionLevel As Integer
        Dim objSecurity As New DotblogBlogSecurity.DotblogbSecurity
        Dim strPass, strAuth As String

        Try
            ' Response.Redirect ends the request, so a missing cookie never reaches the .Value
            ' reads below.
            If Request.Cookies("qPassword") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If
                
            strAuth = Request.Cookies("qAuthor").Value
            strPass = Request.Cookies("qPassword").Value

            If objSecurity.CheckUsers(strAuth, strPass) = False
                Response.Redirect("default.aspx")
            End If

            intPermissionLevel = objSecurity.CheckPermissions(strAuth)
            ' Permission levels 1 and 2 are sent away; every other level may delete.
            if intPermissionLevel = 1 or IntPermissionLevel = 2 then
                Response.Redirect("permissions.aspx?Case=4")
            end if

            strID = Request.QueryString("cat")
            ' Digits pass through HtmlEncode unchanged, so "cat=12" shows "12" and later parses
            ' back as 12.
            lblID.Text = Server.HtmlEncode(strID)

        Catch objAbort As System.Threading.ThreadAbortException
            ' A redirect above ends the request; keep its target.
        Catch objException As Exception
				
            Response.Redirect("error.aspx")
        End Try
    End Sub

    Public Sub btnNo_Click(o As Object, e As EventArgs)
        Response.Redirect("categoryadmin.aspx")
    End Sub

    Public Sub btnYes_Click(o As Object, e As EventArgs)
        Dim objBravibexData As New DotblogWData
        Dim intCategoryID As Integer

        Try
            ' Only text that parses as an integer reaches the SQL; "12" builds "DELETE FROM
            ' datCategory WHERE datCategoryID=12", while "12a" or an empty label stops here.
            If Not Integer.TryParse(lblID.Text, intCategoryID) Then
                lblErr.Text = "An error occured: invalid category."
                Exit Sub
            End If

            objBravibexData.SQLString = "DELETE FROM datCategory WHERE datCategoryID=" & intCategoryID.ToString()
            objBravibexData.OpenParameterSet
            objBravibexData.ExecuteDataUpdater
            Response.Redirect("categoryadmin.aspx?Entry=" & strID)
        Catch objException As Exception
            lblErr.Text = "An error occured: " & objException.Message
        End Try	

    End Sub

End Class
