Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient

''' <summary>
''' Code-behind for a one-time setup page: the button handler takes a SQL Server connection string
''' typed by the user, creates the blog's tables, views and paging procedures in that database,
''' seeds an administrator and a default category, and reports the outcome in a label.
''' </summary>
Public Class DotblogdbCreator
    Inherits Page

    ''' <summary>
    ''' Hidden until the handler sets Visible, then shows either the success message with the seeded
    ''' login or the exception message.
    ''' </summary>
    Protected WithEvents lblResult As Label
    ''' <summary>
    ''' Its text is used unchanged as the connection string; an empty or malformed value makes the
    ''' SqlConnection constructor or Open throw, which lands in the Catch.
    ''' </summary>
    Protected WithEvents txtString As TextBox
    Protected WithEvents btnDB As Button

    ''' <summary>
    ''' Runs every statement in order on one open connection, each as its own command with no
    ''' transaction. If one throws, the rest are skipped and objects already created stay, so a
    ''' second click on the same database stops at the first CREATE TABLE because datAuthor already
    ''' exists.
    ''' </summary>
    Sub btnDB_Click _
    (ByVal o As Object, ByVal e As System.EventArgs)

        'Pass .Blog connection string value from TextBox control
        Dim DotblogConn As String = txtString.Text
        ' Declared outside the Try so the Finally block can reach it; it stays Nothing when the
        ' constructor throws.
        Dim sqlConn As SqlConnection = Nothing

        Try
            'connect to SQL Server
            sqlConn = New SqlConnection(DotblogConn)

            'open connection
            sqlConn.Open()

            Dim SQLStr As String
            Dim cmd As SqlCommand

            'create datAuthor table
            SQLStr = "CREATE TABLE datAuthor " & _
            "(datAuthorID INT PRIMARY KEY NOT NULL IDENTITY , " & _
            "auAuthor VARCHAR(50) NOT NULL, " & _
            "auPassword VARCHAR(50) NOT NULL, " & _
            "auLevel INT NOT NULL, " & _
            "auSend BIT DEFAULT 0, " & _
            "auEmail VARCHAR(100))"
            ' auLevel holds the role number that vwGetAuthors turns into a name; auSend defaults
            ' to 0 when an insert omits it, as the administrator insert below does.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create datBlogroll table
            SQLStr = "CREATE TABLE datBlogroll " & _
            "(datBlogrollID INT PRIMARY KEY NOT NULL IDENTITY, " & _
            "brURL VARCHAR(100) NOT NULL, " & _
            "brBlogName VARCHAR(100) NOT NULL)"
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create datComments table
            SQLStr = "CREATE TABLE datComments " & _
            "(datCommentsID INT PRIMARY KEY NOT NULL IDENTITY, " & _
            "cmName VARCHAR(100) NOT NULL, " & _
            "cmURL VARCHAR(255) NOT NULL, " & _
            "cmEmail VARCHAR(100) NOT NULL, " & _
            "cmComment TEXT NOT NULL, " & _
            "cmDatEntryID INT NOT NULL, " & _
            "cmIPAddress VARCHAR(20))"
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create datEntry table
            SQLStr = "CREATE TABLE datEntry " & _
            "(datEntryID INT PRIMARY KEY NOT NULL IDENTITY, " & _
            "enEntryText TEXT NOT NULL, " & _
            "enEntryTitle VARCHAR(1000) NOT NULL, " & _
            "enExtended TEXT, " & _
            "enDate DATETIME NOT NULL, " & _
            "enAuthor VARCHAR(100) NOT NULL, " & _
            "enDatCategoryID INT NOT NULL, " & _
            "enDraft BIT DEFAULT 0, " & _
            "enTop BIT DEFAULT 0)"
            ' enDatCategoryID is NOT NULL, so every entry needs a category ID, which the 'None'
            ' seed row supplies; enDraft and enTop default to 0, so a new entry appears in
            ' vwBlogOutput and is not sorted to the top.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create datTrackBack table
            SQLStr = "CREATE TABLE datTrackback " & _
            "(datTrackbackID INT PRIMARY KEY NOT NULL IDENTITY, " & _
            "tbTitle VARCHAR(255) NOT NULL, " & _
            "tbExcerpt TEXT NOT NULL, " & _
            "tbURL VARCHAR(100) NOT NULL, " & _
            "tbBlogName VARCHAR(100) NOT NULL, " & _
            "tbDatEntryID INT NOT NULL, " & _
            "tbIPAddress VARCHAR(20))"
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create datBlackList table
            SQLStr = "CREATE TABLE datBlacklist " & _
            "(datBlacklistID INT PRIMARY KEY NOT NULL IDENTITY, " & _
            "blItem VARCHAR(100) NOT NULL)"
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create datIP table
            SQLStr = "CREATE TABLE datIP " & _
            "(datIPID INT PRIMARY KEY NOT NULL IDENTITY, " & _
            "ipAddress VARCHAR(20) NOT NULL)"
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create datCategory table
            SQLStr = "CREATE TABLE datCategory " & _
            "(datCategoryID INT PRIMARY KEY NOT NULL IDENTITY, " & _
            "ctItem VARCHAR(100) NOT NULL)"
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create vwGetComments view
            SQLStr = "CREATE VIEW vwGetComments " & _
            "AS SELECT DISTINCT TOP 100 PERCENT datEntry.datEntryID, " & _
            "datEntry.enEntryTitle FROM  datComments INNER JOIN " & _
            "datEntry ON datComments.cmDatEntryID = datEntry.datEntryID " & _
            "ORDER BY datEntry.datEntryID DESC"
            ' Lists each entry with at least one comment once, newest first; TOP 100 PERCENT is
            ' what lets SQL Server accept ORDER BY inside a view. getComments pages over this
            ' view.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create vwGetAuthors view
            SQLStr = "CREATE VIEW vwGetAuthors " & _
            "AS SELECT TOP 100 PERCENT datAuthorID, " & _
            "auAuthor, CASE auLevel WHEN 1 " & _
            "THEN 'Contributor' WHEN 2 THEN 'Editor' " & _
            "WHEN 3 THEN 'Manager' ELSE 'Other' END AS " & _
            "auRole FROM  datAuthor ORDER BY auAuthor"
            ' Maps auLevel 1, 2 and 3 to Contributor, Editor and Manager and anything else to
            ' Other, so the seeded administrator with level 3 shows as Manager.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create vwBlogTrackbacks view
            SQLStr = "CREATE VIEW vwBlogTrackbacks " & _
            "AS SELECT datEntry.datEntryID, " & _
            "COUNT(datTrackback.datTrackbackID) AS " & _
            "Trackbacks FROM datEntry INNER JOIN " & _
            "datTrackback ON datEntry.datEntryID = " & _
            "datTrackback.tbDatEntryID GROUP BY " & _
            "datEntry.datEntryID"
            ' Because of the inner join, an entry with no trackbacks has no row here; vwBlogOutput
            ' uses a left join to still list such entries.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create EditTrackback view
            SQLStr = "CREATE VIEW EditTrackbacks " & _
            "AS SELECT DISTINCT TOP 100 PERCENT " & _
            "datEntry.datEntryID, " & _
            "datEntry.enEntryTitle FROM  datEntry " & _
            "INNER JOIN datTrackback ON datEntry.datEntryID " & _
            "= datTrackback.tbDatEntryID ORDER BY " & _
            "datEntry.datEntryID DESC"
            ' Same shape as vwGetComments but over trackbacks; GetTrackBacks pages over it.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create vwBlogComments view
            SQLStr = "CREATE VIEW vwBlogComments " & _
            "AS SELECT datEntry.datEntryID, " & _
            "COUNT(datComments.datCommentsID) AS Comments " & _
            "FROM datEntry INNER JOIN datComments ON " & _
            "datEntry.datEntryID = datComments.cmDatEntryID " & _
            "GROUP BY datEntry.datEntryID"
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create vwBlogOutput view
            SQLStr = "CREATE VIEW vwBlogOutput " & _
            "AS SELECT TOP 100 PERCENT datEntry.datEntryID, " & _
            "datEntry.enEntryText, " & _
            "datEntry.enEntryTitle, " & _
            "datEntry.enExtended, datEntry.enDate, " & _
            "datEntry.enAuthor, vwBlogComments.Comments, " & _
            "vwBlogTrackbacks.Trackbacks, " & _
            "datEntry.enDatCategoryID, " & _
            "datCategory.ctItem, " & _
            "datEntry.enDraft, datEntry.enTop FROM  " & _
            "datEntry LEFT OUTER JOIN datCategory ON " & _
            "datEntry.enDatCategoryID = " & _
            "datCategory.datCategoryID LEFT OUTER JOIN " & _
            "vwBlogComments ON " & _
            "datEntry.datEntryID = " & _
            "vwBlogComments.datEntryID LEFT OUTER JOIN " & _
            "vwBlogTrackbacks ON " & _
            "datEntry.datEntryID = " & _
            "vwBlogTrackbacks.datEntryID WHERE " & _
            "(datEntry.enDraft = 0) ORDER BY " & _
            "datEntry.enTop DESC, " & _
            "datEntry.datEntryID DESC"
            ' Has to follow vwBlogComments and vwBlogTrackbacks, since a view's referenced objects
            ' must exist. The left joins keep every non-draft entry, leaving Comments or
            ' Trackbacks NULL rather than 0 when there are none. Entries with enTop = 1 sort
            ' first, each group newest ID first.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create getComments sproc
            SQLStr = "CREATE PROCEDURE getComments " & _
            "@PageSize int, @PageNumber int AS " & _
            "DECLARE @Ignore int DECLARE @LastID int " & _
            "IF @PageNumber > 1 BEGIN SET @Ignore = " & _
            "@PageSize * (@PageNumber - 1) " & _
            "SET ROWCOUNT @Ignore SELECT @LastID = " & _
            "datEntryID FROM vwGetComments ORDER BY " & _
            "datEntryID DESC END ELSE BEGIN SET " & _
            "ROWCOUNT @PageSize END SET ROWCOUNT " & _
            "@PageSize SELECT datEntryID, enEntryTitle " & _
            "FROM vwGetComments WHERE (@LastID IS NULL OR datEntryID < " & _
            "@LastID) ORDER BY datEntryID DESC SET " & _
            "ROWCOUNT 0"
            ' Keyset paging over IDs in descending order. On page 1 @LastID stays NULL and the
            ' first @PageSize rows return. For PageSize 10 and PageNumber 3, ROWCOUNT 20 limits
            ' the assigning SELECT to the 20 highest IDs, leaving @LastID at the 20th, and the
            ' second SELECT returns the 10 IDs below it, rows 21 to 30. With fewer rows than are
            ' skipped, @LastID ends at the lowest ID and the page is empty. SET ROWCOUNT 0 clears
            ' the limit for later statements.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create GetEntries sproc
            SQLStr = "CREATE PROCEDURE GetEntries " & _
            "@PageSize int, @PageNumber int AS DECLARE " & _
            "@Ignore int DECLARE @LastID int IF " & _
            "@PageNumber > 1 BEGIN SET @Ignore = " & _
            "@PageSize * (@PageNumber - 1) " & _
            "SET ROWCOUNT @Ignore SELECT @LastID = " & _
            "datEntryID FROM datEntry ORDER BY " & _
            "datEntryID DESC END ELSE BEGIN SET " & _
            "ROWCOUNT @PageSize END SET ROWCOUNT " & _
            "@PageSize SELECT datEntryID, enEntryTitle, " & _
            "CASE WHEN enDraft <> 0 THEN '(Draft)' ELSE " & _
            "' ' END AS Draft FROM datEntry WHERE " & _
            "(@LastID IS NULL OR datEntryID < @LastID) ORDER BY datEntryID " & _
            "DESC SET ROWCOUNT 0"
            ' Same paging as getComments but over all entries, drafts included, with a Draft
            ' column holding '(Draft)' or a single space.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create GetTrackbacks sproc
            SQLStr = "CREATE PROCEDURE GetTrackBacks " & _
            "@PageSize INT, @PageNumber INT AS " & _
            "DECLARE @Ignore int DECLARE @LastID int " & _
            "IF @PageNumber > 1 " & _
            "BEGIN SET @Ignore = @PageSize * " & _
            "(@PageNumber - 1) SET ROWCOUNT @Ignore " & _
            "SELECT @LastID = datEntryID FROM " & _
            "EditTrackbacks ORDER BY datEntryID DESC " & _
            "END ELSE BEGIN  SET ROWCOUNT @PageSize " & _
            "END SET ROWCOUNT @PageSize SELECT " & _
            "DatEntryID, enEntryTitle FROM EditTrackbacks " & _
            "WHERE (@LastID IS NULL OR datEntryID < @LastID) ORDER BY " & _
            "datEntryID DESC SET ROWCOUNT 0"
            ' Same paging again, over EditTrackbacks.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'create administrator
            SQLStr = "INSERT INTO datAuthor(auAuthor, " & _
            "auPassword, auLevel) VALUES('Administrator'," & _
            " 'password', 3)"
            ' Seeds the login that the success message reports; level 3 is the Manager role in
            ' vwGetAuthors.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            'populate category table
            SQLStr = "INSERT INTO datCategory(ctItem) " & _
            "VALUES('None')"
            ' On the freshly created table this row gets identity 1, giving entries a category to
            ' point to before any others exist.
            cmd = New SqlCommand(SQLStr, sqlConn)
            cmd.ExecuteNonQuery()
            cmd = Nothing

            ' Reached only if every statement above succeeded.
            lblResult.Text = "The .Blog database objects have been successfully created. " & _
            " You may now log into the administration console with the User Name """ & _
            "Administrator"" and the password ""password""."
            lblResult.Visible = True

        Catch ex As Exception

            ' Shows only the first exception's message; statements after the failing one never
            ' ran.
            lblResult.Text = "An error ocurred:  " & ex.Message
            lblResult.Visible = True 'Set visible.

        Finally
            ' Closes the connection on both paths; the Nothing check covers a constructor failure,
            ' where no connection object exists.
            If sqlConn IsNot Nothing Then sqlConn.Close()
        End Try

    End Sub

End Class
