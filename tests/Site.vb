' Test helpers: a signed-in browser for the site that ../start.sh starts, its pages and forms,
' the database behind it, and roots seeded in both permission models.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A page as the browser got it.</summary>
Public Class WebPage
    ''' <summary>
    ''' Status, body, request URL and redirect target of one response; Location is Nothing unless
    ''' the server sent a Location header.
    ''' </summary>
    Public Status As HttpStatusCode
    Public Body As String
    Public Url As String
    Public Location As String

    ''' <summary>The form's fields as a browser would post them (inputs, checked boxes, selects, text areas).</summary>
    Public Function Fields() As Dictionary(Of String, String)
        ' Later elements with the same name overwrite earlier ones, so each name maps to one
        ' value.
        Dim result As New Dictionary(Of String, String)
        ' Tags are found with regular expressions rather than an HTML parser, so attributes must
        ' appear inside the tag itself.
        For Each m As Match In Regex.Matches(Body, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim tag As String = m.Value
            Dim name As String = Attr(tag, "name")
            ' An input with no type attribute counts as a text box.
            Dim type As String = If(Attr(tag, "type"), "text").ToLower()
            ' Buttons and file inputs are left out; PostBack adds the clicked button itself, and
            ' files go in multipart posts built elsewhere.
            If name Is Nothing OrElse type = "submit" OrElse type = "button" OrElse type = "file" OrElse type = "image" Then Continue For
            ' Unchecked boxes and radios are not posted, just as a browser omits them.
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(tag, "\schecked", RegexOptions.IgnoreCase) Then Continue For
            ' A checked box with no value attribute posts "on"; any other input with no value
            ' posts an empty string.
            result(name) = If(Attr(tag, "value"), If(type = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(Body, "<select\b([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name As String = Attr(m.Groups(1).Value, "name")
            If name Is Nothing Then Continue For
            Dim options As MatchCollection = Regex.Matches(m.Groups(2).Value, "<option\b([^>]*)>(.*?)</option>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' The option whose attributes mention "selected" wins, otherwise the first option; a
            ' select with no options is left out.
            Dim chosen As Match = options.Cast(Of Match).FirstOrDefault(Function(o) Regex.IsMatch(o.Groups(1).Value, "selected", RegexOptions.IgnoreCase))
            If chosen Is Nothing Then chosen = options.Cast(Of Match).FirstOrDefault()
            ' The option's value attribute is used, otherwise its inner text as it stands, not
            ' HTML-decoded.
            If chosen IsNot Nothing Then result(name) = If(Attr(chosen.Groups(1).Value, "value"), chosen.Groups(2).Value)
        Next
        For Each m As Match In Regex.Matches(Body, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name As String = Attr(m.Groups(1).Value, "name")
            ' Text area content is HTML-decoded, for example "&amp;" becomes "&".
            If name IsNot Nothing Then result(name) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        Return result
    End Function

    ''' <summary>The name attribute of the element whose id ends with this id (ASP.NET prefixes ids in grids; Mono also adds a row suffix "_N").</summary>
    Public Function NameFor(ByVal id As String) As String
        ' The id only has to end with the given id, optionally followed by "_N"; for example
        ' id="grid_ctl02_txtRootName_0" matches "txtRootName". Returns Nothing when nothing
        ' matches.
        Dim m As Match = Regex.Match(Body, "<(input|select|textarea|a)\b[^>]*\bid=""[^""]*" & Regex.Escape(id) & "(_\d+)?""[^>]*>", RegexOptions.IgnoreCase)
        Return If(m.Success, Attr(m.Value, "name"), Nothing)
    End Function

    Public Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        ' The name must follow whitespace, so "data-name" does not count as "name"; only quoted
        ' values are found, group 2 for double quotes and group 3 for single quotes. The name is
        ' placed in the pattern unescaped.
        Dim m As Match = Regex.Match(tag, "\s" & name & "\s*=\s*(""([^""]*)""|'([^']*)')", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Return WebUtility.HtmlDecode(If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value))
    End Function
End Class

''' <summary>A browser signed in as one user, with its own cookies (and so its own session).</summary>
Public Class Browser
    ''' <summary>
    ''' The SITE_URL environment variable overrides the default address; relative URLs in every
    ''' request resolve against this.
    ''' </summary>
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/")
    Public ReadOnly Client As HttpClient
    Public ReadOnly Cookies As New CookieContainer()

    Public Sub New(ByVal user As String)
        ' Redirects are not followed so tests can check a 302 and its Location; cookies go into
        ' this Browser's own container.
        Dim handler As New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = Cookies}
        ' The timeout is long, presumably because some site requests can be slow.
        Client = New HttpClient(handler) With {.BaseAddress = New Uri(BaseUrl), .Timeout = TimeSpan.FromSeconds(120)}
        If user IsNot Nothing Then
            ' Each request is signed in with Basic authentication carrying the user name and a
            ' fixed password part; a Nothing user sends no header at all.
            Client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(user & ":x")))
        End If
    End Sub

    Public Function Send(ByVal request As HttpRequestMessage) As WebPage
        ' Waiting on the async call synchronously keeps every test sequential and simple.
        Dim response As HttpResponseMessage = Client.SendAsync(request).GetAwaiter().GetResult()
        Return New WebPage With {
            .Status = response.StatusCode,
            .Body = response.Content.ReadAsStringAsync().GetAwaiter().GetResult(),
            .Url = request.RequestUri.ToString(),
            .Location = If(response.Headers.Location Is Nothing, Nothing, response.Headers.Location.ToString())}
    End Function

    Public Function [Get](ByVal url As String) As WebPage
        Return Send(New HttpRequestMessage(HttpMethod.Get, url))
    End Function

    Public Function Post(ByVal url As String, ByVal fields As IDictionary(Of String, String)) As WebPage
        ' Fields are sent URL-encoded, as a normal browser form post is.
        Return Send(New HttpRequestMessage(HttpMethod.Post, url) With {.Content = New FormUrlEncodedContent(fields)})
    End Function

    ''' <summary>Posts the page's form back, with changed fields and the clicked button (its name attribute, or Nothing).</summary>
    Public Function PostBack(ByVal page As WebPage, ByVal changes As IDictionary(Of String, String), Optional ByVal button As String = Nothing) As WebPage
        ' The page's own fields, hidden state included, are posted again, with the given changes
        ' laid over them.
        Dim fields As Dictionary(Of String, String) = page.Fields()
        If changes IsNot Nothing Then
            For Each kv In changes
                fields(kv.Key) = kv.Value
            Next
        End If
        ' A submit button counts as clicked when its name is posted; the value itself does not
        ' matter.
        If button IsNot Nothing Then fields(button) = "x"
        ' The first form on the page is used; if it has no action, Attr returns Nothing and the
        ' page's own URL is posted to.
        Dim action As String = WebPage.Attr(Regex.Match(page.Body, "<form\b[^>]*>", RegexOptions.IgnoreCase).Value, "action")
        ' A relative action is resolved against the URL the page came from.
        Return Post(New Uri(New Uri(page.Url), If(action, page.Url)).ToString(), fields)
    End Function

    ''' <summary>Posts Action and data (as JSON) to JSON.ashx and returns the reply's "d" object.</summary>
    Public Function Json(ByVal action As String, ByVal data As Object, Optional ByRef status As HttpStatusCode = Nothing) As JsonElement
        ' The data object is serialised to JSON and sent as one form field next to Action.
        Dim page As WebPage = Post("JSON.ashx", New Dictionary(Of String, String) From {{"Action", action}, {"data", JsonSerializer.Serialize(data)}})
        ' The HTTP status is handed back through the ByRef argument, since the return value is
        ' only the "d" object.
        status = page.Status
        ' The body must be JSON with a "d" property, otherwise parsing or GetProperty throws.
        Return JsonDocument.Parse(page.Body).RootElement.GetProperty("d")
    End Function
End Class

''' <summary>The site's database, reached through the SQL Server stand-in.</summary>
Public Module Db
    ''' <summary>
    ''' The SITE_DB environment variable overrides the default connection string.
    ''' </summary>
    Public ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("SITE_DB"), "Data Source=127.0.0.1,14330;Initial Catalog=iFM;User ID=sa;Password=standin;Encrypt=False;")

    Private Function Command(ByVal cnn As SqlConnection, ByVal sql As String, ByVal args() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, cnn)
        For i As Integer = 0 To args.Length - 1
            ' Arguments become @p0, @p1, ... by position, and Nothing becomes DBNull so it is
            ' written as NULL.
            cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
        Next
        Return cmd
    End Function

    Public Function Exec(ByVal sql As String, ParamArray args() As Object) As Integer
        ' Each call opens and closes its own connection, so consecutive calls share no
        ' transaction.
        Using cnn As New SqlConnection(ConnectionString)
            cnn.Open()
            Return Command(cnn, sql, args).ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(ByVal sql As String, ParamArray args() As Object) As Object
        Using cnn As New SqlConnection(ConnectionString)
            cnn.Open()
            Return Command(cnn, sql, args).ExecuteScalar()
        End Using
    End Function

    Public Function Rows(ByVal sql As String, ParamArray args() As Object) As DataTable
        Using cnn As New SqlConnection(ConnectionString)
            cnn.Open()
            Dim table As New DataTable()
            ' The table is filled completely before the connection closes at End Using.
            table.Load(Command(cnn, sql, args).ExecuteReader())
            Return table
        End Using
    End Function

    Public Function LoginID(ByVal user As String) As Integer
        Return CInt(Scalar("SELECT LoginID FROM tblSecLogins WHERE UserName = @p0", user))
    End Function
End Module

''' <summary>Grants for TestRoot: user, permission digits, user, permission digits, ...</summary>
Public Module TestData
    ''' <summary>
    ''' Arguments are read two at a time as user and digits; a repeated user keeps only its last
    ''' digits. Example: Grants("jdoe", "24") gives {jdoe: "24"}.
    ''' </summary>
    Public Function Grants(ByVal ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function
End Module

''' <summary>A root on disk and in the database, with folders seeded in both permission models.</summary>
Public Class TestRoot
    Public Shared ReadOnly Base As String = "/tmp/ifm/roots"
    Public RootID As Integer
    Public Name As String
    Public Path As String

    ''' <summary>
    ''' grants: user name -> permission codes ("1245": 1 security, 2 edit, 3 add-only, 4 view, 5 share),
    ''' given on the root itself.
    ''' </summary>
    Public Sub New(ByVal grants As Dictionary(Of String, String))
        ' A random name keeps roots from different runs apart on disk and in the database.
        Name = "R" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Path = Base & "/" & Name
        Directory.CreateDirectory(Path)
        ' SCOPE_IDENTITY in the same batch returns the ID of the row just inserted.
        RootID = CInt(Db.Scalar("INSERT INTO tblFMRoots (RootName, RootPath, DispOrder) VALUES (@p0, @p1, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", Name, Path))
        ' The root's own permission rows are seeded as the folder with the empty path.
        AddFolder("", grants)
    End Sub

    ''' <summary>Creates the folder (root-relative, "\A\B", "" for the root) on disk and in both models.</summary>
    Public Function AddFolder(ByVal relPath As String, ByVal grants As Dictionary(Of String, String)) As Integer
        Directory.CreateDirectory(Disk(relPath))
        ' All five digit rows are written even when no user holds a digit; for grants {jdoe: "24"}
        ' digits 2 and 4 get "{jdoe};" and digits 1, 3 and 5 get "".
        For perm As Integer = 1 To 5
            Dim p As String = CStr(perm)
            Dim target As String = String.Concat(grants.Where(Function(g) g.Value.Contains(p)).Select(Function(g) "{" & g.Key & "};"))
            Db.Exec("INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) VALUES (@p0, @p1, @p2, @p3)", RootID, relPath, perm, target)
        Next
        ' The parent is the path up to the last backslash: "\A\B" gives "\A", and "\A" gives ""
        ' (the root). If the parent was never added, Scalar returns Nothing and ParentDirID is
        ' stored as NULL.
        Dim parent As Object = If(relPath = "", Nothing, Db.Scalar("SELECT DirID FROM tblFMDirs WHERE RootID = @p0 AND DirectoryPath = @p1", RootID, relPath.Substring(0, relPath.LastIndexOf("\"c))))
        Dim dirID As Integer = CInt(Db.Scalar("INSERT INTO tblFMDirs (RootID, DirectoryPath, ParentDirID) VALUES (@p0, @p1, @p2); SELECT CAST(SCOPE_IDENTITY() AS int)", RootID, relPath, parent))
        For Each g In grants
            For Each c As Char In g.Value
                ' The second model stores one row per user per digit, keyed by the user's LoginID
                ' and flagged as a login rather than a group.
                Db.Exec("INSERT INTO tblFMDirPermissions (DirID, FMGroupIDOrLoginID, IsLoginID, Permission) VALUES (@p0, @p1, 1, @p2)", dirID, Db.LoginID(g.Key), CInt(CStr(c)))
            Next
        Next
        Return dirID
    End Function

    ''' <summary>The folder's path on disk.</summary>
    Public Function Disk(ByVal relPath As String) As String
        ' Backslashes become slashes for the disk; the empty path gives the root's own folder.
        Return Path & relPath.Replace("\"c, "/"c)
    End Function

    Public Function DirID(ByVal relPath As String) As Integer
        Return CInt(Db.Scalar("SELECT DirID FROM tblFMDirs WHERE RootID = @p0 AND DirectoryPath = @p1", RootID, relPath))
    End Function

    Public Sub WriteFile(ByVal relPath As String, ByVal fileName As String, ByVal text As String)
        ' Writes straight to disk, leaving the database alone and the access log empty.
        File.WriteAllText(Disk(relPath) & "/" & fileName, text)
    End Sub
End Class
