Imports System
Imports System.Web
Imports System.Net.Mail
Imports System.Text.RegularExpressions

''' <summary>
''' Receives trackback pings for a blog entry named in the query string, filters them, and stores
''' the new ones. Page_Load reads title, excerpt, url and blog_name from the request. It quietly
''' drops the ping if DotblogSend flags any field or the sender's IP, or if any field is empty. It
''' then calls CheckDupes so that a URL already in datTrackback is not inserted again. A new ping is
''' inserted with parameters and passed to SendTrackback, and any exception's description becomes
''' the response body.
''' </summary>
Public Class BravibexCatchTrackback
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim DBL As New DotblogEmail.DotblogSend
        ' The sender's address is both checked against the IP list and stored with the ping.
        Dim RemoteAddress As String = Request.UserHostAddress

        Try
            Response.Clear()
            Response.ContentType = "text/xml"

            ' An absent Entry key compares equal to "" here, so such requests get an empty
            ' text/xml response.
            If Request.QueryString.Item("Entry") <> "" Then

                Dim ParamTB_title As String = ""
                Dim ParamTB_excerpt As String = ""
                Dim ParamTB_url As String = ""
                Dim ParamTB_blog_name As String = ""
                Dim EntryNo As Integer
                ' A non-numeric entry makes CInt throw, which ends in the Catch below.
                EntryNo = CInt(Request.QueryString.Item("entry"))

                ' Request.Params covers the query string, form fields, cookies and server
                ' variables, so a ping may arrive by GET or POST.
                If Request.Params.Item("title") IsNot Nothing Then
                    ParamTB_title = Request.Params.Item("title")
                End If
                If Request.Params.Item("excerpt") IsNot Nothing Then

                    ParamTB_excerpt = Request.Params.Item("excerpt")

                End If
                If Request.Params.Item("url") IsNot Nothing Then
                    Dim UrlArray() As String = Split(Request.Params.Item("url"), ",")

                    ParamTB_url = UrlArray(0)
                End If

                If Request.Params.Item("blog_name") IsNot Nothing Then

                    ParamTB_blog_name = Request.Params.Item("blog_name")

                End If

                If DBL.CheckBlacklist(ParamTB_title) Or DBL.CheckBlacklist(ParamTB_excerpt) Or _
                    DBL.CheckBlacklist(ParamTB_url) Or DBL.CheckIP(RemoteAddress) Or DBL.CheckBlacklist(ParamTB_blog_name) Then

                    ' A rejected ping ends with no body written.
                    Exit Sub

                End If

                If Len(ParamTB_title) < 1 Or Len(ParamTB_excerpt) < 1 Or Len(ParamTB_url) < 1 _
                    Or Len(ParamTB_blog_name) < 1 Then

                    Exit Sub

                End If


                If Not CheckDupes(ParamTB_url) Then

                    Dim DW As New DotblogWebData.DotblogWData
                    DW.SQLString = "INSERT INTO datTrackback(tbTitle, tbExcerpt, tbURL, tbBlogName, tbDatEntryID, tbIPAddress)" _
                    & " VALUES(@Title, @Excerpt, @URL, @BlogName, @EntryID, @IP)"
                    DW.OpenParameterSet()
                    DW.adocWD.Parameters.AddWithValue("@Title", ParamTB_title)
                    DW.adocWD.Parameters.AddWithValue("@Excerpt", ParamTB_excerpt)
                    DW.adocWD.Parameters.AddWithValue("@URL", ParamTB_url)
                    DW.adocWD.Parameters.AddWithValue("@BlogName", ParamTB_blog_name)
                    DW.adocWD.Parameters.AddWithValue("@EntryID", EntryNo)
                    DW.adocWD.Parameters.AddWithValue("@IP", RemoteAddress)
                    DW.ExecuteDataUpdater()

                    DBL.SendTrackback(ParamTB_blog_name, ParamTB_title, ParamTB_excerpt, _
                                    ParamTB_url, EntryNo, RemoteAddress)


                End If

            End If
        Catch ex As Exception
            Response.Write(Err.Description)
        End Try


    End Sub

    ''' <summary>
    ''' Returns True when any stored tbURL equals URL. Single quotes are doubled so the URL stays
    ''' inside the SQL string literal.
    ''' </summary>
    Function CheckDupes(ByVal URL As String) As Boolean
        Dim DW As New DotblogWebData.DotblogWData
        Dim Match As Boolean = False

        DW.SQLString = "SELECT tbURL FROM datTrackback WHERE tbURL='" & Replace(URL, "'", "''") & "'"

        DW.OpenBasicReader()
        Do While DW.dtrWD.Read
            If DW.dtrWD.Item("tbURL") = URL Then
                Match = True
            End If
        Loop
        DW.CloseBasicReader()
        Return Match

    End Function

End Class
