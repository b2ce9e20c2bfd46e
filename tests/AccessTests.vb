Imports Xunit

''' <summary>
''' Tests in the "Site" collection run one after another, not in parallel. Their writes to the
''' shared database therefore never overlap with another class's tests.
''' </summary>
<Collection("Site")>
Public Class AccessTests
    Private ReadOnly Site As SiteFixture

    Public Sub New(ByVal Site As SiteFixture)
        Me.Site = Site
    End Sub

    ''' <summary>
    ''' The level-1 author is inserted only when the lookup finds no 'carl' row, so every test that
    ''' calls this shares one row. Each call still logs in with a fresh Browser and its own cookies.
    ''' </summary>
    Private Shared Function Contributor() As Browser
        If Db.Value("SELECT datAuthorID FROM datAuthor WHERE auAuthor = 'carl'") Is Nothing Then
            Db.Rows("INSERT INTO datAuthor(auAuthor, auPassword, auLevel) VALUES('carl', 'pw', 1)")
        End If
        Dim Carl As New Browser
        Carl.LogIn("carl", "pw")
        Return Carl
    End Function

    <Fact>
    Public Sub AContributorIsKeptOutOfThePagesAboveTheirLevel()
        Dim Carl As Browser = Contributor()
        ' Each admin page maps to the permissions page the contributor should be redirected to.
        ' The Case number depends on what the page guards.
        Dim Expected As New Dictionary(Of String, String) From {
            {"editentry.aspx?Entry=" & Site.Entry, "permissions.aspx?Case=1"},
            {"editcomment.aspx?Entry=" & Site.Entry & "&Comment=1", "permissions.aspx?Case=1"},
            {"antispam.aspx", "permissions.aspx?Case=5"},
            {"delTB.aspx?TBID=1", "permissions.aspx?Case=3"},
            {"checkSpam.aspx?Comment=1&Term=x", "permissions.aspx?Case=3"},
            {"DeleteCategory.aspx?cat=1", "permissions.aspx?Case=4"},
            {"addAuthor.aspx", "permissions.aspx?Case=6"},
            {"EditAuthor.aspx?AuthID=1", "permissions.aspx?Case=6"}}
        For Each Page In Expected
            Assert.Equal("/admin/" & Page.Value, Carl.Get("admin/" & Page.Key).Location)
        Next
        ' The upload page itself opens with status 200. The refusal comes only once a file is
        ' posted.
        Dim Upload As Page = Carl.Get("admin/dotblogUpload.aspx")
        Assert.Equal(200, Upload.Status)
        Assert.EndsWith("permissions.aspx?Case=3", Carl.Upload(Upload, "", "denied.txt", "no").Location)
    End Sub

    <Fact>
    Public Sub AContributorDeletesOnlyTheirOwnEntry()
        Dim Carl As Browser = Contributor()
        Dim Others As Integer = Db.AddEntry("Not Carl's")
        Dim Own As Integer = Db.AddEntry("Carl's", Author:="carl")
        ' Someone else's entry is refused on the first GET. Carl's own entry needs the confirming
        ' btnYes post, and the two database checks show that only that one row went.
        Assert.Equal("/admin/permissions.aspx?Case=1", Carl.Get("admin/deleteentry.aspx?Entry=" & Others).Location)
        Assert.EndsWith("edit.aspx", Carl.Post(Carl.Get("admin/deleteentry.aspx?Entry=" & Own), "btnYes=Yes").Location)
        Assert.Empty(Db.Rows("SELECT * FROM datEntry WHERE datEntryID = @p0", Own))
        Assert.Single(Db.Rows("SELECT * FROM datEntry WHERE datEntryID = @p0", Others))
    End Sub

    <Fact>
    Public Sub AStrangerNeverReachesAnAdminPage()
        Dim Stranger As New Browser
        For Each Path As String In {"edit.aspx", "DotblogAddEntry.aspx", "editentry.aspx?Entry=1", "deleteentry.aspx?Entry=1", "categoryadmin.aspx", "EditCategory.aspx?cat=1", "DeleteCategory.aspx?cat=1", "editcomments.aspx?Entry=1", "editcomment.aspx?Entry=1&Comment=1", "antispam.aspx", "checkSpam.aspx?Comment=1&Term=x", "trackbacks.aspx", "delTB.aspx?TBID=1", "authors.aspx", "addAuthor.aspx", "EditAuthor.aspx?AuthID=1", "DotblogBlogrollAdmin.aspx", "dotblogUpload.aspx", "DotblogSendTBPings.aspx"}
            ' Every admin page sends a browser with no login cookies back to the login page.
            Assert.Equal("/admin/default.aspx", Stranger.Get("admin/" & Path).Location)
        Next
    End Sub

    <Fact>
    Public Sub TheEvaluationVersionRefusesEveryLogInPastFortyNineEntries()
        Dim Added As New List(Of Integer)
        Try
            ' Entries are added until datEntry holds 50 rows; for example, from 47 existing rows
            ' three are added. At 50, even the right administrator password is refused and no
            ' cookie is set.
            While CInt(Db.Value("SELECT COUNT(*) FROM datEntry")) < 50
                Added.Add(Db.AddEntry("Filler " & Added.Count))
            End While
            Dim Refused As New Browser
            Assert.Contains("The user name or password is not right.", Refused.LogIn("Administrator", "password").Body)
            Assert.Null(Refused.Cookie("qAuthor"))
        Finally
            For Each Entry As Integer In Added
                Db.Rows("DELETE FROM datEntry WHERE datEntryID = @p0", Entry)
            Next
        End Try
    End Sub

End Class
