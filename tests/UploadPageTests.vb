Imports System.Data
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>File upload through uploadFile.aspx: a multipart post of the form with the file.</summary>
Public Class UploadPageTests

    ''' <summary>
    ''' The folder is passed as the path query value, escaped because it holds backslashes.
    ''' </summary>
    Private Shared Function Open(ByVal browser As Browser, ByVal root As TestRoot, ByVal dir As String) As WebPage
        Return browser.Get("uploadFile.aspx?RootID=" & root.RootID & "&path=" & Uri.EscapeDataString(dir))
    End Function

    ''' <summary>Posts the upload form as a browser does: multipart, its fields, the button, and the file under the RadUpload's name.</summary>
    Private Shared Function Upload(ByVal browser As Browser, ByVal page As WebPage, ByVal fileName As String, ByVal text As String, Optional ByVal changes As Dictionary(Of String, String) = Nothing) As WebPage
        ' The page's form must post multipart data; otherwise the file part could not be sent.
        Dim form As String = Regex.Match(page.Body, "<form\b[^>]*>", RegexOptions.IgnoreCase).Value
        Assert.Equal("multipart/form-data", WebPage.Attr(form, "enctype"))
        Dim content As New MultipartFormDataContent()
        ' The form's fields, with the given changes laid over them, go in as plain text parts.
        Dim fields As Dictionary(Of String, String) = page.Fields()
        If changes IsNot Nothing Then
            For Each kv In changes
                fields(kv.Key) = kv.Value
            Next
        End If
        For Each kv In fields
            content.Add(New StringContent(kv.Value), kv.Key)
        Next
        ' The button and the upload control are posted under the prefixed names the page gives
        ' them, found with NameFor.
        content.Add(New StringContent("Upload"), page.NameFor("btnUpload"))
        content.Add(New ByteArrayContent(Encoding.UTF8.GetBytes(text)), page.NameFor("RadUploadFM"), fileName)
        ' The form's action is resolved against the URL the page came from.
        Dim url As String = New Uri(New Uri(page.Url), WebPage.Attr(form, "action")).ToString()
        Return browser.Send(New HttpRequestMessage(HttpMethod.Post, url) With {.Content = content})
    End Function

    ''' <summary>
    ''' Rows come back as typed tuples ordered by LogID, so whole lists can be compared directly.
    ''' </summary>
    Private Shared Function LogRows(ByVal root As TestRoot) As List(Of (Action As String, DirPath As String, FileName As String, LoginID As Integer))
        Return Db.Rows("SELECT Action, DirPath, FileName, LoginID FROM tblFMAccessLog WHERE RootID = @p0 ORDER BY LogID", root.RootID).Rows.Cast(Of DataRow) _
            .Select(Function(r) (CStr(r("Action")), CStr(r("DirPath")), CStr(r("FileName")), CInt(r("LoginID")))).ToList()
    End Function

    <Fact>
    Public Sub UploadSavesTheFileAndLogsU()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        Dim browser As New Browser("jdoe")

        Dim done As WebPage = Upload(browser, Open(browser, root, "\A"), "report.txt", "hello")

        Assert.Contains("was uploaded successfully", done.Body)
        Assert.Equal("hello", File.ReadAllText(root.Disk("\A") & "/report.txt"))
        Assert.Equal({("U", "\A", "report.txt", Db.LoginID("jdoe"))}, LogRows(root))
    End Sub

    <Fact>
    Public Sub UploadUnderANewNameKeepsTheExtension()
        ' jdoe holds add-only (3) only on the root, which is enough to upload under a new name.
        Dim root As New TestRoot(Grants("jdoe", "3"))
        Dim browser As New Browser("jdoe")

        Dim done As WebPage = Upload(browser, Open(browser, root, ""), "report.txt", "hello",
                                     New Dictionary(Of String, String) From {{"chkRename", "on"}, {"txtNewNameOnUpload", "summary"}})

        ' The new name is given without an extension; the original ".txt" is appended, giving
        ' "summary.txt".
        Assert.Contains("summary.txt", done.Body)
        Assert.Equal("hello", File.ReadAllText(root.Disk("") & "/summary.txt"))
        Assert.False(File.Exists(root.Disk("") & "/report.txt"))
        Assert.Equal({("U", "", "summary.txt", Db.LoginID("jdoe"))}, LogRows(root))
    End Sub

    <Fact>
    Public Sub UploadOverAnExistingFileReplacesIt()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        root.WriteFile("\A", "a.txt", "old")
        Dim browser As New Browser("jdoe")

        ' A name conflict gives a page offering btnReplace, and the file on disk is not yet
        ' touched.
        Dim ask As WebPage = Upload(browser, Open(browser, root, "\A"), "a.txt", "new")
        Assert.Contains("btnReplace", ask.Body)
        Assert.Equal("old", File.ReadAllText(root.Disk("\A") & "/a.txt"))
        ' The follow-up postback carries no file, so the upload must be held by the server between
        ' the two requests.
        Dim done As WebPage = browser.PostBack(ask, Nothing, "btnReplace")

        Assert.Contains("was uploaded successfully", done.Body)
        Assert.Equal("new", File.ReadAllText(root.Disk("\A") & "/a.txt"))
        Dim id As Integer = Db.LoginID("jdoe")
        ' The replace logs "XF" and then "U" for the same file.
        Assert.Equal({("XF", "\A", "a.txt", id), ("U", "\A", "a.txt", id)}, LogRows(root))
    End Sub

    <Fact>
    Public Sub UploadOverAnExistingFileCanBeSavedUnderAnotherName()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.WriteFile("", "a.txt", "old")
        root.WriteFile("", "b.txt", "other")
        Dim browser As New Browser("jdoe")

        Dim ask As WebPage = Upload(browser, Open(browser, root, ""), "a.txt", "new")
        ' Choosing not to replace shows the rename box, prefilled with the base name without its
        ' extension.
        Dim rename As WebPage = browser.PostBack(ask, Nothing, "btnNoReplace")
        Assert.Equal("a", rename.Fields()("txtNewnameOnConflict"))
        ' "b" becomes "b.txt" once the extension is added, and that name is taken, so the page
        ' asks again.
        Dim taken As WebPage = browser.PostBack(rename, New Dictionary(Of String, String) From {{"txtNewnameOnConflict", "b"}}, "btnRename")
        Assert.Contains("The file 'b' already exists. Please choose another name.", taken.Body)
        Dim done As WebPage = browser.PostBack(taken, New Dictionary(Of String, String) From {{"txtNewnameOnConflict", "a2"}}, "btnRename")

        Assert.Contains("a2.txt", done.Body)
        Assert.Equal("new", File.ReadAllText(root.Disk("") & "/a2.txt"))
        Assert.Equal("old", File.ReadAllText(root.Disk("") & "/a.txt"))
        Assert.Equal("other", File.ReadAllText(root.Disk("") & "/b.txt"))
        Assert.Equal({("U", "", "a2.txt", Db.LoginID("jdoe"))}, LogRows(root))
    End Sub

    <Fact>
    Public Sub UploadOverAnExistingFileCanBeCancelledAndLeadsBackToTheFolder()
        ' An add-only user is offered only another name, and may cancel there.
        Dim root As New TestRoot(Grants("jdoe", "3"))
        root.WriteFile("", "a.txt", "old")
        Dim browser As New Browser("jdoe")

        Dim ask As WebPage = Upload(browser, Open(browser, root, ""), "a.txt", "new")
        ' With add-only and no edit, the conflict page offers no replace button.
        Assert.DoesNotContain("btnReplace", ask.Body)
        Dim done As WebPage = browser.PostBack(ask, Nothing, "btnCfmDelete2")

        Assert.Contains("The upload was cancelled.", done.Body)
        ' Only a.txt remains in the folder, so the cancelled upload leaves no copy behind.
        Assert.Equal({"a.txt"}, Directory.GetFiles(root.Disk("")).Select(Function(f) Path.GetFileName(f)).ToArray())
        Assert.Equal("old", File.ReadAllText(root.Disk("") & "/a.txt"))
        Assert.Empty(LogRows(root))
        Dim back As WebPage = browser.PostBack(done, Nothing, "btnBack2")
        ' The back button redirects to the folder view with an empty path, that is, the root.
        Assert.Equal("/FM_viewFolder.aspx?RootID=" & root.RootID & "&path=", back.Location)
    End Sub

    <Fact>
    Public Sub UploadIsRefusedWithoutTheRightAndForABadName()
        ' jdoe may only view the root but may edit \Mine.
        Dim root As New TestRoot(Grants("jdoe", "4"))
        root.AddFolder("\Mine", Grants("jdoe", "2"))
        Dim browser As New Browser("jdoe")

        Dim noRight As WebPage = Open(browser, root, "")
        Assert.Contains("You do not have permission to upload files to this folder.", noRight.Body)
        ' A refused page shows no upload control at all.
        Assert.DoesNotContain("RadUploadFM", noRight.Body)
        ' A new name containing a slash is rejected before anything is saved.
        Dim bad As WebPage = Upload(browser, Open(browser, root, "\Mine"), "a.txt", "x",
                                    New Dictionary(Of String, String) From {{"chkRename", "on"}, {"txtNewNameOnUpload", "sub/a"}})
        Assert.Contains("The file name is not valid. Please choose another name.", bad.Body)

        ' No file exists anywhere under the root and nothing is logged, so neither refusal wrote
        ' anything.
        Assert.Empty(Directory.GetFiles(root.Disk(""), "*", SearchOption.AllDirectories))
        Assert.Empty(LogRows(root))
    End Sub

End Class
