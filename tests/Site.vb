Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One answer of the site.
Public Class Page
    ''' <summary>
    ''' The requested path. Post sends a form back to this path.
    ''' </summary>
    Public Path As String
    ''' <summary>
    ''' Redirects are not followed, so a redirect shows up here as its 3xx code.
    ''' </summary>
    Public Status As Integer
    ''' <summary>
    ''' The redirect target from the Location header, or Nothing when the header is absent.
    ''' </summary>
    Public Location As String
    Public Body As String
End Class

' Drives the running site as a browser does: keeps cookies, posts a form back with its hidden fields.
Public Class Browser
    ''' <summary>
    ''' The handler shares this container, so cookies set by any answer go with every later request
    ''' from the same Browser. Each Browser acts as a separate visitor.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer
    Private ReadOnly Client As HttpClient

    Public Sub New()
        ' Relative paths resolve against the base address. Redirects come back as answers, so
        ' tests can check Status and Location. The timeout is three minutes.
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = False}) With {.BaseAddress = New Uri("http://localhost:8080/"), .Timeout = TimeSpan.FromMinutes(3)}
    End Sub

    Public Function [Get](ByVal Path As String) As Page
        ' .Result blocks until the answer arrives, which keeps every test synchronous.
        Return Answer(Path, Client.GetAsync(Path).Result)
    End Function

    ' Posts Prior's form back with the fields ("name=value") and the button pressed.
    Public Function Post(ByVal Prior As Page, ByVal Button As String, ParamArray Fields As String()) As Page
        ' Hidden fields go first, then the typed fields, then the button.
        Dim Values As List(Of KeyValuePair(Of String, String)) = HiddenFields(Prior)
        For Each Field As String In Fields.Append(Button)
            ' The name is the text before the first "=" and the value is everything after it. So
            ' "txtString=Server=x;Database=y" gives the name txtString and the value
            ' "Server=x;Database=y".
            Values.Add(New KeyValuePair(Of String, String)(Field.Split("="c)(0), Field.Substring(Field.IndexOf("="c) + 1)))
        Next
        Return PostContent(Prior.Path, New FormUrlEncodedContent(Values))
    End Function

    ' Posts dotblogUpload.aspx's multipart form back with one file.
    Public Function Upload(ByVal Form As Page, ByVal Folder As String, ByVal Name As String, ByVal Text As String) As Page
        Dim Content As New MultipartFormDataContent
        For Each Hidden In HiddenFields(Form)
            Content.Add(New StringContent(Hidden.Value), Hidden.Key)
        Next
        Content.Add(New StringContent(Folder), "txtFolder")
        Content.Add(New StringContent("Upload"), "btnUpload")
        ' The file name argument makes this part the uploaded file under MyFile.
        Content.Add(New StringContent(Text), "MyFile", Name)
        Return PostContent(Form.Path, Content)
    End Function

    ' The form's hidden fields (__VIEWSTATE, __EVENTVALIDATION, ...), as a postback sends them.
    Private Shared Function HiddenFields(ByVal Form As Page) As List(Of KeyValuePair(Of String, String))
        ' Matches only hidden inputs whose attributes come in the order type, name, id, value and
        ' whose names start with two underscores. Values are HTML-decoded because the page encodes
        ' them inside attributes.
        Return Regex.Matches(Form.Body, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").Select(Function(Hidden) New KeyValuePair(Of String, String)(Hidden.Groups(1).Value, WebUtility.HtmlDecode(Hidden.Groups(2).Value))).ToList()
    End Function

    Public Function PostContent(ByVal Path As String, ByVal Content As HttpContent) As Page
        Return Answer(Path, Client.PostAsync(Path, Content).Result)
    End Function

    Public Function Cookie(ByVal Name As String) As String
        ' Gives Nothing when no cookie has that name.
        Return Cookies.GetCookies(Client.BaseAddress)(Name)?.Value
    End Function

    Private Function Answer(ByVal Path As String, ByVal Response As HttpResponseMessage) As Page
        Return New Page With {.Path = Path, .Status = CInt(Response.StatusCode), .Location = Response.Headers.Location?.ToString(), .Body = Response.Content.ReadAsStringAsync().Result}
    End Function

    Public Function LogIn(ByVal User As String, ByVal Password As String) As Page
        ' The log-in cookies from the answer stay in Cookies, so this browser acts as the
        ' signed-in author afterwards.
        Return Post([Get]("admin/default.aspx"), "btnLogin=Log in", "txtUser=" & User, "txtPass=" & Password)
    End Function
End Class

' The site's database, reached through the stand-in SQL Server as the site reaches it; values go in as @p0, @p1, ...
Public Module Db
    Public Function Rows(ByVal Sql As String, ParamArray Values As Object()) As List(Of Object())
        ' Binds values by position: Rows(sql, a, b) binds a to @p0 and b to @p1.
        Return Run(Sql, Data.CommandType.Text, Values.Select(Function(v, i) New SqlParameter("@p" & i, v)).ToArray())
    End Function

    ' One page of a paging procedure (getComments, GetEntries, GetTrackBacks), as the site calls it.
    Public Function Paged(ByVal Procedure As String, ByVal PageSize As Integer, ByVal PageNumber As Integer) As List(Of Object())
        Return Run(Procedure, Data.CommandType.StoredProcedure, New SqlParameter("@PageSize", PageSize), New SqlParameter("@PageNumber", PageNumber))
    End Function

    ''' <summary>
    ''' Opens a new connection on each call, using the DOTBLOG_WEBDATA string that the fixture also
    ''' gives the creation page. All rows are read before the connection closes.
    ''' </summary>
    Private Function Run(ByVal Sql As String, ByVal Type As Data.CommandType, ParamArray Parameters As SqlParameter()) As List(Of Object())
        Dim Result As New List(Of Object())
        Using Connection As New SqlConnection(Environment.GetEnvironmentVariable("DOTBLOG_WEBDATA"))
            Connection.Open()
            Using Command As New SqlCommand(Sql, Connection) With {.CommandType = Type}
                Command.Parameters.AddRange(Parameters)
                ' Statements that return no rows still go through the reader. Read is false at
                ' once, and the result is an empty list.
                Using Reader As SqlDataReader = Command.ExecuteReader()
                    While Reader.Read()
                        ' A VB array bound is the upper index, so FieldCount - 1 gives FieldCount
                        ' slots.
                        Dim Row(Reader.FieldCount - 1) As Object
                        ' Database NULLs arrive as DBNull.Value, not Nothing.
                        Reader.GetValues(Row)
                        Result.Add(Row)
                    End While
                End Using
            End Using
        End Using
        Return Result
    End Function

    Public Function Value(ByVal Sql As String, ParamArray Values As Object()) As Object
        Dim Found As List(Of Object()) = Rows(Sql, Values)
        ' Nothing means no row came back. A row with a NULL first column, such as MAX over an
        ' empty table, gives DBNull instead.
        Return If(Found.Count = 0, Nothing, Found(0)(0))
    End Function

    Public Function AddEntry(ByVal Title As String, Optional ByVal Author As String = "Administrator", Optional ByVal Draft As Integer = 0, Optional ByVal DaysOld As Integer = 0) As Integer
        ' Category 1 and enTop 0 are fixed. The text is "Text of " plus Title, which the tests
        ' look for. The date is set DaysOld days back.
        Rows("INSERT INTO datEntry(enEntryText, enEntryTitle, enDate, enAuthor, enDatCategoryID, enDraft, enTop) VALUES(@p0, @p1, @p2, @p3, 1, @p4, 0)", "Text of " & Title, Title, Date.Now.AddDays(-DaysOld), Author, Draft)
        ' Takes the highest id as the new entry. This holds because tests run one at a time. The
        ' Object is converted to Integer on return.
        Return Value("SELECT MAX(datEntryID) FROM datEntry")
    End Function

    Public Function AddComment(ByVal Entry As Integer, ByVal Text As String) As Integer
        ' Commenter name, URL, email and address are fixed; only the text and the entry vary.
        Rows("INSERT INTO datComments(cmName, cmURL, cmEmail, cmComment, cmDatEntryID, cmIPAddress) VALUES('Sam', 'http://sam.example/', 'sam@example.com', @p0, @p1, '10.0.0.9')", Text, Entry)
        Return Value("SELECT MAX(datCommentsID) FROM datComments")
    End Function

    ' Another blog's trackback receiver on loopback: answers the next ping with Body; gives its URL.
    Public Function Receiver(ByVal Body As String) As String
        ' Serves one request only: the continuation answers the first ping and then closes the
        ' listener.
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://localhost:8091/")
        Listener.Start()
        ' GetContextAsync returns at once, so the URL is handed back before any ping arrives, and
        ' the reply is written later on another thread.
        Listener.GetContextAsync().ContinueWith(Sub(Ping)
                                                    Dim Bytes As Byte() = Text.Encoding.UTF8.GetBytes(Body)
                                                    ' The length is set in UTF-8 bytes before the body
                                                    ' is written.
                                                    Ping.Result.Response.ContentLength64 = Bytes.Length
                                                    Ping.Result.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                                                    Ping.Result.Response.Close()
                                                    Listener.Close()
                                                End Sub)
        Return "http://localhost:8091/"
    End Function

    ' Mails in the mail server's maildir that hold the text.
    Public Function MailsWith(ByVal Text As String) As Integer
        ' Counts files in the maildir's "new" folder. Files are never removed, so mails from
        ' earlier tests with the same text are counted too.
        Return Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("DOTBLOG_MAIL"), "new")).Count(Function(f) File.ReadAllText(f).Contains(Text))
    End Function
End Module

' The site set up as an admin does it first: the database objects, then a log-in; one shared entry.
Public Class SiteFixture
    ''' <summary>
    ''' Body of the answer to the database-creation post.
    ''' </summary>
    Public ReadOnly CreationText As String
    ''' <summary>
    ''' Holds the administrator's log-in cookies for every test in the collection.
    ''' </summary>
    Public ReadOnly Admin As New Browser
    Public ReadOnly Entry As Integer

    Public Sub New()
        ' Must come first, because the log-in and AddEntry need the database objects this post
        ' creates.
        CreationText = Admin.Post(Admin.Get("admin/dotblogDBcreation.aspx"), "btnDB=Create", "txtString=" & Environment.GetEnvironmentVariable("DOTBLOG_WEBDATA")).Body
        Admin.LogIn("Administrator", "password")
        Entry = AddEntry("Shared entry")
    End Sub
End Class

''' <summary>
''' xUnit builds one SiteFixture for all classes tagged Collection("Site") and passes it to their
''' constructors.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class
