Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class DotblogSendTBPings
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request and acts as a login gate: both the qAuthor and qPassword cookies must
    ''' be present and pass CheckUsers, or the browser is sent back to default.aspx.
    ''' </summary>
    Sub Page_Load()
        Dim objConn As New DotblogBlogSecurity.DotblogbSecurity
        Dim strPassword, strAuthor As String

        Try
            ' Response.Redirect ends the request, so each missing-cookie check stops execution
            ' before the .Value reads below touch a cookie that is Nothing.
            If Request.Cookies("qPassword") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            If Request.Cookies("qAuthor") Is Nothing Then
                Response.Redirect("default.aspx")
            End If

            strAuthor = Request.Cookies("qAuthor").Value
            strPassword = Request.Cookies("qPassword").Value

            If objConn.CheckUsers(strAuthor, strPassword) = False Then
                Response.Redirect("default.aspx")
            End If
        Catch ex As System.Threading.ThreadAbortException
            ' Raised by Response.Redirect; let the redirect complete
        Catch ex As Exception
            ' Any other failure, such as an exception from CheckUsers, sends the user to
            ' error.aspx instead.
            Response.Redirect("error.aspx")
        End Try

    End Sub

    ''' <summary>
    ''' Posts one form-encoded trackback ping to URL and appends a result line to lblTB, so repeated
    ''' calls within one click leave one line per target.
    ''' </summary>
    Public Sub SendTrackBack(ByVal URL As String, ByVal PostURL As String, ByVal Title As String, ByVal Excerpt As String)
        Dim request As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse = Nothing
        Dim reader As System.IO.StreamReader
        Dim writer As System.IO.Stream
        Dim encoding As System.Text.UTF8Encoding
        Dim data As String
        Dim byteData() As Byte

        ' Construct the web request object pointing at the trackback url

        request = CType(System.Net.WebRequest.Create(URL), System.Net.HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"

        ' Define the POST parameters to send
        data = "Title=" & Server.UrlEncode(Title) & "&blog_name=" & Server.UrlEncode(System.Configuration.ConfigurationManager.AppSettings("BlogName")) & "&excerpt=" & Server.UrlEncode(Excerpt) & "&url=" & Server.UrlEncode(PostURL)
        'encode the data into a byte array
        encoding = New System.Text.UTF8Encoding
        ' ContentLength must equal the number of bytes written, which is why the body is converted
        ' to a byte array first.
        byteData = encoding.GetBytes(data)

        ' Set the content length in the request headers
        request.ContentLength = byteData.Length

        ' Write data to request stream
        writer = request.GetRequestStream()
        writer.Write(byteData, 0, byteData.Length)
        ' Closing the request stream completes the body before GetResponse sends the request.
        writer.Close()

        ' Get trackback status in the form of XML
        response = CType(request.GetResponse(), System.Net.HttpWebResponse)
        ' GetResponse throws on network errors or HTTP error statuses, so control goes straight to
        ' the caller's Catch without writing a result line for this target.
        Try
            reader = New System.IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.ASCII)
            Dim result As String = reader.ReadToEnd()
            ' An empty reply or the standard <error>0</error> status is a success
            If Len(result) < 1 OrElse InStr(result, "<error>0</error>") > 0 Then
                ' For example, a reply containing <error>1</error> and a message lands in the
                ' failure branch, with the whole reply shown HTML-encoded.
                lblTB.Text = lblTB.Text & "TrackBack Ping to " & Server.HtmlEncode(URL) & " was successful<br />"
            Else
                lblTB.Text = lblTB.Text & "TrackBack Ping to " & Server.HtmlEncode(URL) & " failed for the following reason : " & Server.HtmlEncode(result) & "<br />"
            End If
            lblTB.Visible = True
            reader.Close()
        Finally
            ' The response is closed even if reading its body throws.
            response.Close()
        End Try

    End Sub

    Public Sub BtnPing_Click(ByVal o As Object, ByVal e As EventArgs)
        Dim PostURL As String
        Dim TBURL As String
        Dim Title As String
        Dim Excerpt As String
        Try
            ' Left returns the whole text when it is shorter, so a 300-character excerpt becomes
            ' its first 255 characters and a 40-character one is sent unchanged.
            Excerpt = Left(txtExc.Text, 255)
            PostURL = txtPost.Text
            Title = txtTitle.Text
            ' Each non-empty box gets a ping, in order from 1 to 4, all sharing the same post URL,
            ' title and excerpt.
            If Len(txtTB1.Text) > 0 Then
                TBURL = txtTB1.Text
                SendTrackBack(TBURL, PostURL, Title, Excerpt)
            End If
            If Len(txtTB2.Text) > 0 Then
                TBURL = txtTB2.Text
                SendTrackBack(TBURL, PostURL, Title, Excerpt)
            End If
            If Len(txtTB3.Text) > 0 Then
                TBURL = txtTB3.Text
                SendTrackBack(TBURL, PostURL, Title, Excerpt)
            End If
            If Len(txtTB4.Text) > 0 Then
                TBURL = txtTB4.Text
                SendTrackBack(TBURL, PostURL, Title, Excerpt)
            End If
            ' Hidden only when every ping returns without an exception; a throw skips the
            ' remaining boxes and this line, and leaves the earlier results in lblTB.
            btnPing.Visible = False
        Catch exp As Exception
            lblErr.Text = "An error occured: " & Server.HtmlEncode(exp.Message)
        End Try

    End Sub

End Class
