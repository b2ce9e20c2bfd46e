Imports System.Net.Http
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Tagging the class with the "Site" collection gives all its tests one shared SiteFixture and one
''' database. Parallel runs are off for the whole assembly, so tests run one at a time and rows
''' added by one test stay visible to the next.
''' </summary>
<Collection("Site")>
Public Class PublicPageTests
    ''' <summary>
    ''' Injected by xUnit through the constructor. Its Entry is the id of the entry the fixture
    ''' inserted, which most tests here comment on.
    ''' </summary>
    Private ReadOnly Site As SiteFixture

    Public Sub New(ByVal Site As SiteFixture)
        Me.Site = Site
    End Sub

    ''' <summary>
    ''' Walks the two-step comment form: load Path, post it with Preview pressed, check that the
    ''' submit button appeared, then post the preview page back with Submit pressed. The same fields
    ''' go with both posts. Url and Name have defaults that a test can override, for example Url:=""
    ''' or Name:="Bo".
    ''' </summary>
    Private Shared Function Comment(ByVal Visitor As Browser, ByVal Path As String, ByVal Text As String, Optional ByVal Url As String = "http://ann.example/", Optional ByVal Name As String = "Ann") As Page
        Dim Fields As String() = {"txtName=" & Name, "txtEmail=ann@example.com", "txtUrl=" & Url, "txtComment=" & Text, "chkRemember=on"}
        ' Posting the fetched page through Browser.Post sends its hidden view-state fields back,
        ' as a real postback does.
        Dim Preview As Page = Visitor.Post(Visitor.Get(Path), "btnPreview=Preview", Fields)
        Assert.Contains("id=""btnSubmit""", Preview.Body)
        ' Posts the preview page, not the first one, so the submit carries the view state that the
        ' preview step produced.
        Return Visitor.Post(Preview, "btnSubmit=Post", Fields)
    End Function

    <Fact>
    Public Sub DetailsShowsTheEntryAndTakesAMailedComment()
        Db.Rows("UPDATE datAuthor SET auSend = 1, auEmail = 'admin@example.com' WHERE auAuthor = 'Administrator'")
        Db.Rows("INSERT INTO datBlogroll(brURL, brBlogName) VALUES('http://friend.example/', 'Friend''s blog')")
        Db.AddComment(Site.Entry, "An earlier word")
        Dim Visitor As New Browser
        Dim Shown As Page = Visitor.Get("details.aspx?Entry=" & Site.Entry)
        Assert.Contains("Text of Shared entry", Shown.Body)
        Assert.Contains("An earlier word", Shown.Body)
        Assert.Contains("Friend's blog</a>", Shown.Body)
        Assert.Contains("details.aspx?Entry=" & Site.Entry & """ target=""_blank"">Shared entry", Shown.Body)

        Dim Posted As Page = Comment(Visitor, "details.aspx?Entry=" & Site.Entry, "Lovely <b>post</b>")
        Assert.Contains("Lovely post", Posted.Body)
        Assert.Equal(1, Db.Rows("SELECT * FROM datComments WHERE cmDatEntryID = @p0 AND cmComment = 'Lovely post'", Site.Entry).Count)
        ' Mail files build up across tests, so each test uses comment text that no other test
        ' uses.
        Assert.Equal(CInt(Db.Value("SELECT COUNT(*) FROM datAuthor WHERE auSend = 1")), Db.MailsWith("Lovely post"))
        ' The checked remember box makes the site set a cName cookie holding the posted name.
        Assert.Equal("Ann", Visitor.Cookie("cName"))

        ' Same browser, so the cName cookie from the first post is still sent. The stored name
        ' must follow the posted field ("Bo"), not the cookie.
        Comment(Visitor, "details.aspx?Entry=" & Site.Entry, "Said under a new name", Name:="Bo")
        Assert.Equal("Bo", CStr(Db.Value("SELECT cmName FROM datComments WHERE cmComment = 'Said under a new name'")))
    End Sub

    <Fact>
    Public Sub DefaultShowsTheLatestEntryAndTakesItsComments()
        Db.Rows("UPDATE datAuthor SET auSend = 1, auEmail = 'admin@example.com' WHERE auAuthor = 'Administrator'")
        ' The new entry is dated now, so it is the one default.aspx shows, along with its comment.
        Dim Latest As Integer = Db.AddEntry("Latest entry")
        Db.AddComment(Latest, "First to say so")
        Dim Shown As Page = New Browser().Get("default.aspx")
        Assert.Contains("Latest entry", Shown.Body)
        Assert.Contains("First to say so", Shown.Body)
        ' details.aspx with no Entry in the query also shows the latest entry's comments.
        Assert.Contains("First to say so", New Browser().Get("details.aspx").Body)

        ' Posts an empty URL from the front page, with no entry id in the path.
        Assert.Contains("Said on the front page", Comment(New Browser, "default.aspx", "Said on the front page", Url:="").Body)
        ' Single() fails on zero or several matches. The row must name the latest entry and hold
        ' an empty cmURL.
        Assert.Equal({Latest, ""}, Db.Rows("SELECT cmDatEntryID, cmURL FROM datComments WHERE cmComment = 'Said on the front page'").Single())
        Assert.Equal(CInt(Db.Value("SELECT COUNT(*) FROM datAuthor WHERE auSend = 1")), Db.MailsWith("Said on the front page"))
    End Sub

    <Fact>
    Public Sub RssListsThePublishedEntriesOnly()
        Db.AddEntry("Out in the feed")
        ' Differs from the entry above only in enDraft.
        Db.AddEntry("Still a draft", Draft:=1)
        ' Parsing the body as XML also requires the feed to be well formed.
        Dim Feed As XDocument = XDocument.Parse(New Browser().Get("DotblogRSS.aspx").Body)
        Assert.Equal("2.0", Feed.Root.Attribute("version").Value)
        ' Other tests' entries may be in the feed too, so only presence and absence are checked.
        Dim Titles = Feed.Descendants("item").Select(Function(i) i.Element("title").Value).ToList()
        Assert.Contains("Out in the feed", Titles)
        Assert.DoesNotContain("Still a draft", Titles)
    End Sub

    <Fact>
    Public Sub CatchTrackbackStoresAndMailsACompletePingOnly()
        Db.Rows("UPDATE datAuthor SET auSend = 1, auEmail = 'admin@example.com' WHERE auAuthor = 'Administrator'")
        ' Each ping is a fresh browser posting form fields to the shared entry's trackback
        ' receiver.
        Dim Ping = Function(Fields As Dictionary(Of String, String)) New Browser().PostContent("catchtrackback.aspx?Entry=" & Site.Entry, New FormUrlEncodedContent(Fields))
        Ping(New Dictionary(Of String, String) From {{"title", "Their post"}, {"excerpt", "They wrote"}, {"url", "http://them.example/1"}, {"blog_name", "Their blog"}})
        Assert.Equal(Site.Entry, Db.Value("SELECT tbDatEntryID FROM datTrackback WHERE tbURL = 'http://them.example/1'"))
        Assert.True(Db.MailsWith("http://them.example/1") > 0)

        ' Lacks an excerpt. Db.Value returns Nothing when no row matches, so Assert.Null checks
        ' that nothing was stored.
        Ping(New Dictionary(Of String, String) From {{"title", "No excerpt"}, {"url", "http://them.example/2"}, {"blog_name", "Their blog"}})
        Assert.Null(Db.Value("SELECT datTrackbackID FROM datTrackback WHERE tbURL = 'http://them.example/2'"))
    End Sub

    <Fact>
    Public Sub ABlacklistedTermOrABannedAddressRefusesAComment()
        ' The same message is expected whether the cause is a term or the address.
        Const Refused As String = "You have attempted to enter a comment using a blacklisted term"
        Db.Rows("INSERT INTO datBlacklist(blItem) VALUES('casino')")
        ' The Finally block removes the blacklist row even when the assertion fails, so later
        ' tests in the shared database are not refused.
        Try
            Assert.Contains(Refused, Comment(New Browser, "details.aspx?Entry=" & Site.Entry, "Visit my casino").Body)
        Finally
            Db.Rows("DELETE FROM datBlacklist")
        End Try
        ' Bans 127.0.0.1. The browser's base address is localhost, so its harmless comment is
        ' refused.
        Db.Rows("INSERT INTO datIP(ipAddress) VALUES('127.0.0.1')")
        Try
            Assert.Contains(Refused, Comment(New Browser, "details.aspx?Entry=" & Site.Entry, "A clean word").Body)
        Finally
            Db.Rows("DELETE FROM datIP")
        End Try
        ' Neither refused comment may have been stored.
        Assert.Empty(Db.Rows("SELECT * FROM datComments WHERE cmComment IN ('Visit my casino', 'A clean word')"))
    End Sub

    <Fact>
    Public Sub TheSameCommentTwiceFromOneAddressIsStoredOnce()
        ' Each call uses a new browser, so no cookies or view state are shared between them. Only
        ' the address and the text repeat, and a single row must result.
        Comment(New Browser, "details.aspx?Entry=" & Site.Entry, "Said twice")
        Comment(New Browser, "details.aspx?Entry=" & Site.Entry, "Said twice")
        Assert.Single(Db.Rows("SELECT * FROM datComments WHERE cmComment = 'Said twice'"))
    End Sub

    <Fact>
    Public Sub CommentsCloseOnAnEntryOverThirtyDaysOld()
        ' DaysOld:=31 moves enDate back 31 days, one day past the limit in the test's name.
        Dim Shown As Page = New Browser().Get("details.aspx?Entry=" & Db.AddEntry("Old entry", DaysOld:=31))
        Assert.Contains("Comments for this entry are closed.", Shown.Body)
        ' The comment box itself must be gone, not just hidden behind the message.
        Assert.DoesNotContain("txtComment", Shown.Body)
    End Sub

End Class
