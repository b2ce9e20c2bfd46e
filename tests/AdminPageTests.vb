Imports System.IO
Imports System.Net.Http
Imports Xunit

<Collection("Site")>
Public Class AdminPageTests
    Private ReadOnly Site As SiteFixture
    Private ReadOnly Admin As Browser

    Public Sub New(ByVal Site As SiteFixture)
        Me.Site = Site
        Admin = Site.Admin
    End Sub

    <Fact>
    Public Sub DbCreationCreatesTheObjectsOnce()
        ' CreationText holds what the fixture's own creation run showed. Posting the creation page
        ' again, with the connection string from DOTBLOG_WEBDATA, must then fail, because the
        ' objects already exist.
        Assert.Contains("The .Blog database objects have been successfully created.", Site.CreationText)
        Dim Again As Page = Admin.Post(Admin.Get("admin/dotblogDBcreation.aspx"), "btnDB=Create", "txtString=" & Environment.GetEnvironmentVariable("DOTBLOG_WEBDATA"))
        Assert.Contains("An error ocurred:", Again.Body)
        Assert.Contains("already exists", Again.Body)

        ' A comment and a trackback are added to Site.Entry so that each of the three procedures
        ' has a row for it. The test then checks that Site.Entry appears in the first column of
        ' some row each one returns.
        Db.AddComment(Site.Entry, "Paged")
        Db.Rows("INSERT INTO datTrackback(tbTitle, tbExcerpt, tbURL, tbBlogName, tbDatEntryID) VALUES('t', 'e', 'http://paged.example/', 'b', @p0)", Site.Entry)
        For Each Procedure As String In {"getComments", "GetEntries", "GetTrackBacks"}
            Assert.Contains(Site.Entry, Db.Paged(Procedure, 1000, 1).Select(Function(Row) CInt(Row(0))))
        Next
    End Sub

    <Fact>
    Public Sub LogInSetsTheCookiesForTheRightPasswordOnly()
        Dim Right As New Browser
        Assert.Equal("edit.aspx", Right.LogIn("Administrator", "password").Location.Split("/"c).Last())
        Assert.Equal("Administrator", Right.Cookie("qAuthor"))
        Assert.Equal("password", Right.Cookie("qPassword"))

        Dim Wrong As New Browser
        Assert.Contains("The user name or password is not right.", Wrong.LogIn("Administrator", "guess").Body)
        Assert.Null(Wrong.Cookie("qAuthor"))
    End Sub

    <Fact>
    Public Sub AddEntryPreviewsSavesAndPingsATrackback()
        ' The entry text holds a CRLF and an apostrophe to check both conversions. EnterPreview
        ' turns "Line one" CRLF "It's two" into "Line one<br />It's two" for the preview.
        ' EnterText then stores it as "Line one<br />It&#39;s two", which is what the database
        ' lookup below searches for.
        Dim Fields As String() = {"txtTitle=Added entry", "txtEntry=Line one" & vbCrLf & "It's two", "txtExt=", "drdCategory=1", "txtTB=http://localhost:8080/catchtrackback.aspx?Entry=" & Site.Entry & "&From=add"}
        Dim Preview As Page = Admin.Post(Admin.Get("admin/DotblogAddEntry.aspx"), "btnPreview=Preview", Fields)
        Assert.Contains("Line one<br />It's two", Preview.Body)
        ' Save is posted from the preview page, so its form state is sent along with the same
        ' fields.
        Dim Saved As Page = Admin.Post(Preview, "btnSubmit=Save", Fields)
        ' The page shows the trackback URL HTML-encoded, so its & appears as &amp;.
        Assert.Contains("Entry=" & Site.Entry & "&amp;From=add was successful", Saved.Body)
        Dim Added As Integer = Db.Value("SELECT datEntryID FROM datEntry WHERE enEntryTitle = 'Added entry' AND enEntryText = 'Line one<br />It&#39;s two'")
        ' The trackback target is the site's own catchtrackback page for Site.Entry. A
        ' datTrackback row for Site.Entry whose URL ends in the new entry's details link shows the
        ' ping was both sent and received.
        Assert.NotNull(Db.Value("SELECT datTrackbackID FROM datTrackback WHERE tbDatEntryID = @p0 AND tbURL LIKE @p1", Site.Entry, "%details.aspx?Entry=" & Added))
    End Sub

    <Fact>
    Public Sub EditEntryChangesTheEntry()
        Dim Entry As Integer = Db.AddEntry("Before the edit")
        Dim Form As Page = Admin.Get("admin/editentry.aspx?Entry=" & Entry)
        Assert.Contains("value=""Before the edit""", Form.Body)
        Dim Fields As String() = {"txtTitle=After the edit", "txtEntry=New text", "txtExt=", "drdCategory=1", "chkTop=on"}
        ' Preview must come first; Save is posted from the page the preview returns.
        Dim Saved As Page = Admin.Post(Admin.Post(Form, "btnPreview=Preview", Fields), "btnSubmit=Save", Fields)
        Assert.EndsWith("edit.aspx", Saved.Location)
        ' The checked chkTop box comes back from the enTop column as True.
        Assert.Equal({"After the edit", "New text", True}, Db.Rows("SELECT enEntryTitle, enEntryText, enTop FROM datEntry WHERE datEntryID = @p0", Entry)(0))
    End Sub

    <Fact>
    Public Sub DeleteEntryDeletesIt()
        Dim Entry As Integer = Db.AddEntry("To be deleted")
        Assert.EndsWith("edit.aspx", Admin.Post(Admin.Get("admin/deleteentry.aspx?Entry=" & Entry), "btnYes=Yes").Location)
        Assert.Empty(Db.Rows("SELECT * FROM datEntry WHERE datEntryID = @p0", Entry))
    End Sub

    <Fact>
    Public Sub EditListsTheEntriesWithTheirLinks()
        Dim List As String = Admin.Get("admin/edit.aspx").Body
        For Each Link As String In {"editentry.aspx?Entry=", "deleteentry.aspx?Entry=", "editcomments.aspx?Entry="}
            Assert.Contains(Link & Site.Entry & """", List)
        Next
    End Sub

    <Fact>
    Public Sub CategoriesAreListedRenamedAndDeleted()
        Db.Rows("INSERT INTO datCategory(ctItem) VALUES('Travel')")
        ' The category was just inserted directly, so the highest datCategoryID is taken as its
        ' id.
        Dim Category As Integer = Db.Value("SELECT MAX(datCategoryID) FROM datCategory")
        Assert.Contains("EditCategory.aspx?cat=" & Category & """", Admin.Get("admin/categoryadmin.aspx").Body)
        Assert.EndsWith("categoryadmin.aspx", Admin.Post(Admin.Get("admin/EditCategory.aspx?cat=" & Category), "btnAdd=Save", "txtName=Journeys").Location)
        Assert.Equal("Journeys", CStr(Db.Value("SELECT ctItem FROM datCategory WHERE datCategoryID = @p0", Category)))
        Assert.Contains("categoryadmin.aspx", Admin.Post(Admin.Get("admin/DeleteCategory.aspx?cat=" & Category), "btnYes=Yes").Location)
        Assert.Empty(Db.Rows("SELECT * FROM datCategory WHERE datCategoryID = @p0", Category))
    End Sub

    <Fact>
    Public Sub CommentsAreListedAndEdited()
        Dim Comment As Integer = Db.AddComment(Site.Entry, "Typo'd")
        Dim Link As String = "editcomment.aspx?Entry=" & Site.Entry & "&amp;Comment=" & Comment
        Assert.Contains(Link, Admin.Get("admin/editcomments.aspx?Entry=" & Site.Entry).Body)
        ' The list shows the link with &amp;, which has to become & again before the link can be
        ' requested.
        Dim Form As Page = Admin.Get("admin/" & Link.Replace("&amp;", "&"))
        ' The textarea may show the apostrophe as &#39;, so it is turned back into ' before the
        ' check.
        Assert.Contains("Typo'd</textarea>", Form.Body.Replace("&#39;", "'"))
        Dim Preview As Page = Admin.Post(Form, "btnPreview=Preview", "txtEntry=Fixed" & vbCrLf & "it")
        Assert.Contains("Fixed<br />it", Preview.Body)
        Assert.EndsWith("editcomments.aspx?Entry=" & Site.Entry, Admin.Post(Preview, "btnSubmit=Save", "txtEntry=Fixed" & vbCrLf & "it").Location)
        ' The comment editor stores the CRLF as <br />, the same way the entry text is stored.
        Assert.Equal("Fixed<br />it", CStr(Db.Value("SELECT cmComment FROM datComments WHERE datCommentsID = @p0", Comment)))
    End Sub

    <Fact>
    Public Sub AntispamFindsATermAndDeletesEveryCommentWithIt()
        ' Two of the three comments contain "pills", one of them at a different position in the
        ' text. Deleting all comments with the term must remove both and keep "No spam here".
        Dim Kept As Integer = Db.AddComment(Site.Entry, "No spam here")
        Dim Spam As Integer = Db.AddComment(Site.Entry, "Cheap pills today")
        Db.AddComment(Site.Entry, "More cheap pills")
        Dim Found As Page = Admin.Post(Admin.Get("admin/antispam.aspx"), "btnSearch=Find", "txtTerm=pills")
        Assert.Contains("checkSpam.aspx?Comment=" & Spam & "&amp;Term=pills", Found.Body)
        Dim Asked As Page = Admin.Post(Found, "btnAll=Delete all", "txtTerm=pills")
        Assert.Contains("Are you sure", Asked.Body)
        ' The term is posted again with the confirmation so the delete knows which comments to
        ' remove.
        Admin.Post(Asked, "btnYes=Yes", "txtTerm=pills")
        Assert.Empty(Db.Rows("SELECT * FROM datComments WHERE cmComment LIKE '%pills%'"))
        Assert.Single(Db.Rows("SELECT * FROM datComments WHERE datCommentsID = @p0", Kept))
    End Sub

    <Fact>
    Public Sub CheckSpamDeletesOneComment()
        Dim Spam As Integer = Db.AddComment(Site.Entry, "Buy now")
        Dim Asked As Page = Admin.Get("admin/checkSpam.aspx?Comment=" & Spam & "&Term=Buy")
        Assert.EndsWith("antispam.aspx", Admin.Post(Asked, "btnYes=Yes").Location)
        Assert.Empty(Db.Rows("SELECT * FROM datComments WHERE datCommentsID = @p0", Spam))
    End Sub

    <Fact>
    Public Sub TrackbacksAreListedByPageAndDeleted()
        Dim Added As New List(Of Integer)
        Try
            ' Entries, each with one trackback, are added until EditTrackbacks counts 31 rows.
            ' That is one more than the 30 links the first page is expected to show, so a second
            ' page is needed.
            While CInt(Db.Value("SELECT COUNT(*) FROM EditTrackbacks")) < 31
                Added.Add(Db.AddEntry("Pinged " & Added.Count))
                Db.Rows("INSERT INTO datTrackback(tbTitle, tbExcerpt, tbURL, tbBlogName, tbDatEntryID) VALUES('t', 'e', 'http://pinger.example/', 'b', @p0)", Added.Last())
            End While
            Dim Oldest As Integer = Db.Value("SELECT MIN(datEntryID) FROM EditTrackbacks")
            Dim First As String = Admin.Get("admin/trackbacks.aspx").Body
            ' Splitting on the details link gives one piece more than the number of links, so 30
            ' links give 31 pieces.
            Assert.Equal(30, First.Split("../details.aspx?Entry=").Length - 1)
            ' The oldest entry is missing from page 1 and appears on page 2, so the list runs
            ' newest first.
            Assert.DoesNotContain("Entry=" & Oldest & """", First)
            Assert.Contains("../details.aspx?Entry=" & Oldest & """", Admin.Get("admin/trackbacks.aspx?Page=2").Body)
        Finally
            ' Each entry's trackbacks are deleted before the entry that they point to.
            For Each Entry As Integer In Added
                Db.Rows("DELETE FROM datTrackback WHERE tbDatEntryID = @p0", Entry)
                Db.Rows("DELETE FROM datEntry WHERE datEntryID = @p0", Entry)
            Next
        End Try
        ' This trackback is added after the cleanup, so the test deletes exactly one known row
        ' through delTB.aspx.
        Db.Rows("INSERT INTO datTrackback(tbTitle, tbExcerpt, tbURL, tbBlogName, tbDatEntryID) VALUES('t', 'e', 'http://unwanted.example/', 'b', @p0)", Site.Entry)
        Dim Trackback As Integer = Db.Value("SELECT MAX(datTrackbackID) FROM datTrackback")
        Assert.EndsWith("trackbacks.aspx", Admin.Post(Admin.Get("admin/delTB.aspx?TBID=" & Trackback), "btnYes=Yes").Location)
        Assert.Empty(Db.Rows("SELECT * FROM datTrackback WHERE datTrackbackID = @p0", Trackback))
    End Sub

    <Fact>
    Public Sub AuthorsAreListedAddedAndEdited()
        Dim List As String = Admin.Get("admin/authors.aspx").Body
        ' The author list shows the name with the level's label and never the password.
        Assert.Contains("<a href=""EditAuthor.aspx?AuthID=1"">Administrator</a> Manager", List)
        Assert.DoesNotContain(">password<", List)
        Dim Fields As String() = {"txtUser=dora", "txtPass=pw", "txtConf=pw", "cboLevel=2", "txtEmail=dora@example.com", "chkSend=on"}
        Assert.EndsWith("authors.aspx", Admin.Post(Admin.Get("admin/addAuthor.aspx"), "btnAdd=Save", Fields).Location)
        Dim Dora As Object() = Db.Rows("SELECT datAuthorID, auLevel, auSend FROM datAuthor WHERE auAuthor = 'dora'")(0)
        ' cboLevel=2 is stored as auLevel 2, and the checked chkSend is stored as auSend True.
        Assert.Equal({2, True}, Dora.Skip(1))

        Dim Form As Page = Admin.Get("admin/EditAuthor.aspx?AuthID=" & Dora(0))
        Assert.Contains("value=""dora@example.com""", Form.Body)
        ' chkSend is left out and txtEmail is empty. Below, auSend must come back False and
        ' auEmail must be NULL rather than an empty string.
        Assert.EndsWith("authors.aspx", Admin.Post(Form, "btnAdd=Save", "txtUser=dora", "txtPass=pw2", "txtConf=pw2", "cboLevel=3", "txtEmail=").Location)
        Assert.Equal({"pw2", 3, False, DBNull.Value}, Db.Rows("SELECT auPassword, auLevel, auSend, auEmail FROM datAuthor WHERE datAuthorID = @p0", Dora(0))(0))
    End Sub

    <Fact>
    Public Sub BlogrollAdminAddsABlog()
        Dim Added As Page = Admin.Post(Admin.Get("admin/DotblogBlogrollAdmin.aspx"), "btnAdd=Add", "txtName=Neighbour", "txtURL=http://neighbour.example/")
        Assert.Contains("<a href=""http://neighbour.example/"">Neighbour</a>", Added.Body)
        Assert.Equal("Neighbour", CStr(Db.Value("SELECT brBlogName FROM datBlogroll WHERE brURL = 'http://neighbour.example/'")))
    End Sub

    <Fact>
    Public Sub UploadPutsTheFileInTheUploadFolder()
        ' A fresh GUID name keeps repeated runs from finding an earlier file. The folder is
        ' created first in case the upload folder does not exist yet.
        Dim Name As String = Guid.NewGuid().ToString("N") & ".txt"
        Dim Target As String = Path.Combine(Environment.GetEnvironmentVariable("DOTBLOG_UPLOADS"), "files", Name)
        Directory.CreateDirectory(Path.GetDirectoryName(Target))
        Try
            Assert.Contains("Your file uploaded sucessfully at server.", Admin.Upload(Admin.Get("admin/dotblogUpload.aspx"), "files", Name, "uploaded").Body)
            Assert.Equal("uploaded", File.ReadAllText(Target))
        Finally
            File.Delete(Target)
        End Try
    End Sub

    <Fact>
    Public Sub SendTrackbackPingsReachesTheReceiver()
        ' Two of the four trackback fields are filled. One points at the site's own catcher. The
        ' other points at the address Db.Receiver returns, which will answer with the given reply,
        ' where error 0 means success.
        Dim Sent As Page = Admin.Post(Admin.Get("admin/DotblogSendTBPings.aspx"), "btnPing=Ping", "txtTitle=Pinged title", "txtPost=http://localhost:8080/details.aspx?Entry=99", "txtExc=An excerpt", "txtTB1=http://localhost:8080/catchtrackback.aspx?Entry=" & Site.Entry, "txtTB2=" & Db.Receiver("<?xml version=""1.0"" encoding=""utf-8""?><response><error>0</error></response>"), "txtTB3=", "txtTB4=")
        Assert.Contains("Entry=" & Site.Entry & " was successful", Sent.Body)
        Assert.Contains("Ping to http://localhost:8091/ was successful", Sent.Body)
        ' The site's own catcher stores the ping's title and gives it the blog name "My Blog".
        Assert.Equal({"Pinged title", "My Blog"}, Db.Rows("SELECT tbTitle, tbBlogName FROM datTrackback WHERE tbURL = 'http://localhost:8080/details.aspx?Entry=99'")(0))
    End Sub

End Class
