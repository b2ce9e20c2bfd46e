Imports System.Net.Mail
Imports System.Configuration


Public Class DotblogSend
    ''' <summary>
    ''' Every method shares this one data object: it sets SQLString, opens the reader dtrWD, walks
    ''' its rows and closes it, so calls on one instance must not overlap.
    ''' </summary>
    Public oData As New DotblogWebData.DotblogWData


    Public Sub SendComment(ByVal CommentFrom As String, ByVal CommenterName As String, ByVal CommentText As String, ByVal CommentURL As String, ByVal EntryID As Integer, ByVal PostName As String, ByVal IPAddress As String)

        Dim EmailBody As String
        Dim NewMessage As MailMessage
        Dim Mailer As SmtpClient

        ' Each user-supplied value passes through HtmlText because the body is sent as HTML; only
        ' the configured BlogURL and the numeric EntryID go in unencoded.
        EmailBody = "<a href=""" & ConfigurationManager.AppSettings("BlogURL") & "details.aspx?Entry=" & EntryID & """>Click here to go to the original Entry</a><br /><br /><strong>Comment From:</strong> " & HtmlText(CommenterName) & "<br /><strong>Email:</strong> " & HtmlText(CommentFrom) & "<br /><strong>URL:</strong> " & HtmlText(CommentURL) & "<br /><strong>IP Address:</strong> " & HtmlText(IPAddress) & "<br /><strong>Comment:</strong> " & HtmlText(CommentText)

        ' One message goes to every author row with auSend = 1; with no such rows, nothing is
        ' sent.
        oData.SQLString = "SELECT auSend, auEmail FROM datAuthor WHERE auSend = 1"
        oData.OpenBasicReader()

        Try
            While oData.dtrWD.Read

                ' The commenter's address is the sender, so an author's reply goes back to the
                ' commenter.
                NewMessage = New MailMessage(CommentFrom, oData.dtrWD.Item("auEmail").ToString)
                NewMessage.Subject = "Blog Comment for " & ConfigurationManager.AppSettings("BlogName") & " - " & PostName
                NewMessage.Body = EmailBody
                NewMessage.IsBodyHtml = True
                ' A parameterless SmtpClient takes its host and credentials from the application's
                ' mail configuration.
                Mailer = New SmtpClient
                Mailer.Send(NewMessage)
                NewMessage = Nothing

            End While
        Finally
            ' Finally closes the reader even when Send throws, so the shared oData can open a new
            ' reader on the next call.
            oData.CloseBasicReader()
        End Try


    End Sub

    Public Sub SendTrackback(ByVal tbBlog As String, ByVal tbTitle As String, ByVal tbExcerpt As String, ByVal tbURL As String, ByVal tbEntry As Integer, ByVal IPAddress As String)

        Dim EmailBody As String
        Dim NewMessage As MailMessage
        Dim Mailer As SmtpClient

        ' The trackback URL is encoded twice here, once as the link target and once as the visible
        ' text.
        EmailBody = "<a href=""" & ConfigurationManager.AppSettings("BlogURL") & "details.aspx?Entry=" & tbEntry & """>Click here to go to the original Entry</a><br /><br /><strong>Trackback From:</strong> " & HtmlText(tbBlog) & "<br /><strong>IP Address:</strong> " & HtmlText(IPAddress) & "<br /><strong>Post Title:</strong> " & HtmlText(tbTitle) & "<br /><strong>URL:</strong> <a href=""" & HtmlText(tbURL) & """>" & HtmlText(tbURL) & "</a><br /><strong>Excerpt:</strong> " & HtmlText(tbExcerpt)

        oData.SQLString = "SELECT auSend, auEmail FROM datAuthor WHERE auSend = 1"
        oData.OpenBasicReader()

        Try
            While oData.dtrWD.Read

                ' Sender and recipient are both the author's own address, since a trackback
                ' carries no email of its own.
                NewMessage = New MailMessage(oData.dtrWD.Item("auEmail").ToString, oData.dtrWD.Item("auEmail").ToString)
                NewMessage.Subject = "New Trackback to " & ConfigurationManager.AppSettings("BlogName")
                NewMessage.Body = EmailBody
                NewMessage.IsBodyHtml = True
                Mailer = New SmtpClient
                Mailer.Send(NewMessage)
                NewMessage = Nothing

            End While
        Finally
            oData.CloseBasicReader()
        End Try


    End Sub

    Public Function CheckBlacklist(ByVal TestString As String) As Boolean

        Dim BadSub As String
        Dim bolCheck As Boolean = False

        oData.SQLString = "Select blItem from datBlacklist"
        oData.OpenBasicReader()

        While oData.dtrWD.Read

            BadSub = CStr(oData.dtrWD.Item("blItem"))
            ' InStr returns 0 when not found; e.g. item "spam" in "buy spam now" gives 5, so the
            ' result becomes True.
            If InStr(TestString, BadSub) <> 0 Then
                bolCheck = True
            End If

        End While
        oData.CloseBasicReader()
        ' True when at least one blacklist item occurs anywhere inside TestString.
        CheckBlacklist = bolCheck

    End Function

    Public Function CheckIP(ByVal TestString As String) As Boolean

        Dim bolCheck As Boolean = False

        ' Doubling single quotes keeps an address such as a'b inside the SQL literal as 'a''b'.
        oData.SQLString = "Select ipAddress from datIP where ipAddress='" & Replace(TestString, "'", "''") & "'"
        oData.OpenBasicReader()

        While oData.dtrWD.Read

            ' Rows are re-checked for an exact match, so True means the address is stored in
            ' datIP.
            If oData.dtrWD.Item("ipAddress") = TestString Then
                bolCheck = True
            End If

        End While
        oData.CloseBasicReader()
        CheckIP = bolCheck

    End Function

    Private Shared Function HtmlText(ByVal Value As String) As String
        If Value Is Nothing Then Return String.Empty
        ' The ampersand is replaced first; if "<" became "&lt;" before that, it would then turn
        ' into "&amp;lt;".
        Return Value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&#39;")
    End Function

End Class
