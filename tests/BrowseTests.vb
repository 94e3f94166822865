Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>Folder browsing (FM_viewFolder.aspx, viewFolder_ajax.aspx) and the error page.</summary>
Public Class BrowseTests

    ''' <summary>
    ''' Posts the RootID and Path form fields to the folder-list endpoint and returns its reply; an
    ''' empty path lists the root's top level, which is how the sort and list tests use it.
    ''' </summary>
    Private Shared Function List(ByVal browser As Browser, ByVal root As TestRoot, ByVal path As String) As WebPage
        Return browser.Post("viewFolder_ajax.aspx", New Dictionary(Of String, String) From {{"RootID", CStr(root.RootID)}, {"Path", path}})
    End Function

    ''' <summary>
    ''' Captures the text after "FN=" up to the next quote or ampersand, and only where a quote
    ''' closes it, so href='...&amp;FN=a.txt' yields "a.txt"; matches come back in page order, which
    ''' lets callers assert the displayed sort.
    ''' </summary>
    Private Shared Function FileNames(ByVal list As WebPage) As String()
        Return Regex.Matches(list.Body, "FN=([^'&]+)'").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub ViewFolderShowsTheFolderAndToolbarPerRights()
        ' jdoe holds "1234" at the root and on \Sub, while guest holds only "4" on \Sub; the
        ' asserts below compare what each of them sees.
        Dim root As New TestRoot(Grants("jdoe", "1234"))
        root.AddFolder("\Sub", Grants("jdoe", "1234", "guest", "4"))

        Dim jdoe As New Browser("jdoe")
        ' The path is escaped so its backslash does not travel raw in the query string.
        Dim page As WebPage = jdoe.Get("FM_viewFolder.aspx?RootID=" & root.RootID & "&path=" & Uri.EscapeDataString("\Sub"))
        Assert.Equal(HttpStatusCode.OK, page.Status)
        ' hRoot and hDir are hidden fields that the page's script reads, so they must echo the
        ' requested root and folder exactly.
        Assert.Equal(CStr(root.RootID), page.Fields()("hRoot"))
        Assert.Equal("\Sub", page.Fields()("hDir"))
        Assert.Contains("Viewing Files in <b>" & root.Name & ":</b>", page.Body)
        Assert.Contains("loadFiles(true)", page.Body)
        Assert.Contains("id=""tb_Upload""", page.Body)
        Assert.Contains("id=""btnRenameThis""", page.Body)
        Assert.Contains("id=""btnSettings""", page.Body)
        ' The LastRootID/LastPath cookies bring the same folder back on the next visit.
        Dim again As WebPage = jdoe.Get("FM_viewFolder.aspx?initial=1")
        ' The tuples compare both fields in one assert; this request carries neither RootID nor
        ' path, so only the cookies from the first visit can supply them.
        Assert.Equal((CStr(root.RootID), "\Sub"), (again.Fields()("hRoot"), again.Fields()("hDir")))

        Dim guest As New Browser("guest")
        ' guest may open \Sub and its file list but gets no Upload or Settings button, and the
        ' page says why uploading is off.
        Dim sub1 As WebPage = guest.Get("FM_viewFolder.aspx?RootID=" & root.RootID & "&path=" & Uri.EscapeDataString("\Sub"))
        Assert.Contains("loadFiles(true)", sub1.Body)
        Assert.DoesNotContain("id=""tb_Upload""", sub1.Body)
        Assert.DoesNotContain("id=""btnSettings""", sub1.Body)
        Assert.Contains("You may not upload files to this folder.", sub1.Body)
        ' guest has no grant on the root itself, so the page still renders but passes false to
        ' loadFiles.
        Dim top As WebPage = guest.Get("FM_viewFolder.aspx?RootID=" & root.RootID)
        Assert.Contains("loadFiles(false)", top.Body)
        ' A folder that is absent renders a page that calls folderMissing() instead of loadFiles.
        Dim missing As WebPage = guest.Get("FM_viewFolder.aspx?RootID=" & root.RootID & "&path=" & Uri.EscapeDataString("\Nowhere"))
        Assert.Contains("folderMissing()", missing.Body)
    End Sub

    <Fact>
    Public Sub BuildPathCreatesTheMissingFolders()
        Dim root As New TestRoot(Grants("jdoe", "1234"))

        ' Neither \Two nor \Two\Three exists before this call; BuildPath=1 makes the page create
        ' both levels.
        Dim page As WebPage = New Browser("jdoe").Get("FM_viewFolder.aspx?BuildPath=1&RootID=" & root.RootID & "&path=" & Uri.EscapeDataString("\Two\Three"))

        Assert.Equal(HttpStatusCode.OK, page.Status)
        Assert.True(Directory.Exists(root.Disk("\Two\Three")))
        ' The built folder gets four permission rows whose Target names jdoe, so its maker can use
        ' it at once.
        Assert.Equal(4, CInt(Db.Scalar("SELECT COUNT(*) FROM tblFMDirectoriesPermission WHERE RootID = @p0 AND DirectoryPath = @p1 AND Target LIKE '%{jdoe};%'", root.RootID, "\Two\Three")))
        Assert.Equal("\Two\Three", page.Fields()("hDir"))
        Assert.Contains("loadFiles(true)", page.Body)
        ' A folder named as its parent goes inside it.
        Call New Browser("jdoe").Get("FM_viewFolder.aspx?BuildPath=1&RootID=" & root.RootID & "&path=" & Uri.EscapeDataString("\Two\Two"))
        Assert.True(Directory.Exists(root.Disk("\Two\Two")))
    End Sub

    <Fact>
    Public Sub SortListReachesTheFileList()
        Dim root As New TestRoot(Grants("jdoe", "4"))
        root.WriteFile("", "a.txt", "1")
        ' The sizes are 1, 3000 and 2000 bytes, so name order (a, b, c) and size-descending order
        ' (b, c, a) differ.
        root.WriteFile("", "b.txt", New String("x"c, 3000))
        root.WriteFile("", "c.txt", New String("x"c, 2000))
        Dim jdoe As New Browser("jdoe")

        Dim page As WebPage = jdoe.Get("FM_viewFolder.aspx?RootID=" & root.RootID)
        Assert.Equal({"a.txt", "b.txt", "c.txt"}, FileNames(List(jdoe, root, "")))
        ' Setting __EVENTTARGET to the dropdown makes the postback look like its change event
        ' rather than a button click.
        Dim sorted As WebPage = jdoe.PostBack(page, New Dictionary(Of String, String) From {{"listSortBy", "SizeDesc"}, {"__EVENTTARGET", "listSortBy"}})

        Assert.Contains("<option selected=""selected"" value=""SizeDesc"">", sorted.Body)
        Assert.Contains("loadFiles(true)", sorted.Body)
        ' The list endpoint takes no sort field, so the new order must come from state saved by
        ' the postback.
        Assert.Equal({"b.txt", "c.txt", "a.txt"}, FileNames(List(jdoe, root, "")))
        ' The next visit keeps the chosen order (SortMode cookie).
        Assert.Contains("<option selected=""selected"" value=""SizeDesc"">", jdoe.Get("FM_viewFolder.aspx?RootID=" & root.RootID).Body)
        Assert.Equal({"b.txt", "c.txt", "a.txt"}, FileNames(List(jdoe, root, "")))
    End Sub

    <Fact>
    Public Sub FolderListShowsWhatTheUserMaySeeWithItsLinks()
        Dim root As New TestRoot(Grants("jdoe", "1234", "guest", "4"))
        root.AddFolder("\Shared", Grants("jdoe", "1234", "guest", "4"))
        root.AddFolder("\Private", Grants("jdoe", "1234"))
        root.WriteFile("", "a.txt", "hello")

        Dim mine As WebPage = List(New Browser("jdoe"), root, "")
        ' The backslashes are doubled because the path sits inside a script string literal.
        Assert.Contains("gotoFolder(""\\Shared"",true)", mine.Body)
        Assert.Contains("gotoFolder(""\\Private"",true)", mine.Body)
        ' The delete link is an HTML attribute, so its ampersands are encoded; the download link
        ' uses single quotes and raw ampersands, with an empty FID at the root.
        Assert.Contains("href=""FM_deleteFolder.aspx?RootID=" & root.RootID & "&amp;Folder=Shared&amp;DirectoryPath=""", mine.Body)
        Assert.Contains("href='FileUpload.ashx?Action=DownloadFile&RID=" & root.RootID & "&FID=&FN=a.txt'", mine.Body)
        Assert.Contains("href=""renameFile.aspx?File=a.txt", mine.Body)

        Dim theirs As WebPage = List(New Browser("guest"), root, "")
        Assert.Contains("gotoFolder(""\\Shared"",true)", theirs.Body)
        ' This is checked against the whole body, so the private folder's name must not appear
        ' anywhere, not only in a link.
        Assert.DoesNotContain("Private", theirs.Body)
        Assert.Contains("FN=a.txt", theirs.Body)
        Assert.DoesNotContain("href=""renameFile.aspx", theirs.Body)
        Assert.DoesNotContain("FM_deleteFolder.aspx", theirs.Body)
    End Sub

    <Fact>
    Public Sub FolderListSendsMissingFolderAndBadRequestToTheirViews()
        Dim root As New TestRoot(Grants("jdoe", "4"))
        Dim jdoe As New Browser("jdoe")

        ' Each failure answers with a redirect, and only the ending of the Location header is
        ' checked.
        Assert.EndsWith("viewFolderMissing.htm", List(jdoe, root, "\Nowhere").Location)
        ' No RootID is posted here, which is what sends this request to the error view.
        Assert.EndsWith("viewFolderError.htm", jdoe.Post("viewFolder_ajax.aspx", New Dictionary(Of String, String) From {{"Path", ""}}).Location)
        Dim denied As WebPage = jdoe.Get("viewFolder_ajax.aspx?nopermission=1")
        Assert.EndsWith("viewFolderNoPermission.htm", denied.Location)
        ' Following the redirect confirms that the target page exists and carries the message.
        Assert.Contains("You do not have permission to view this folder.", jdoe.Get(denied.Location).Body)
    End Sub

    <Fact>
    Public Sub UnhandledPageErrorIsLoggedAndLandsOnTheErrorPage()
        Dim jdoe As New Browser("jdoe")
        ' The count is taken before the request, so the later assert checks for exactly one new
        ' row however many rows came earlier.
        Dim before As Integer = CInt(Db.Scalar("SELECT COUNT(*) FROM tblMainLogs WHERE Details LIKE '%unhandled exception%'"))

        ' A non-numeric BuildPath makes the page fail; the test expects a redirect to error.aspx,
        ' not an error status.
        Dim page As WebPage = jdoe.Get("FM_viewFolder.aspx?BuildPath=x")

        Assert.Equal(HttpStatusCode.Redirect, page.Status)
        Assert.EndsWith("error.aspx", page.Location)
        Dim errorPage As WebPage = jdoe.Get(page.Location)
        Assert.Equal(HttpStatusCode.OK, errorPage.Status)
        Assert.Contains("Sorry, an error occurred", errorPage.Body)
        Assert.Equal(before + 1, CInt(Db.Scalar("SELECT COUNT(*) FROM tblMainLogs WHERE Details LIKE '%unhandled exception%'")))
        ' The newest matching row, by LogID descending, must record jdoe as the first user id.
        Assert.Contains("[ID1 / ID2]=jdoe /", CStr(Db.Scalar("SELECT Details FROM tblMainLogs WHERE Details LIKE '%unhandled exception%' ORDER BY LogID DESC")))
    End Sub

End Class
