Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports Xunit

''' <summary>FileUpload.ashx Action=FileUpload and JSON.ashx ReplaceFile that follows a conflict.</summary>
Public Class UploadHandlerTests

    ''' <summary>Posts one file as multipart form data, as the upload widget does, and returns the reply's "d".</summary>
    Friend Shared Function Upload(ByVal browser As Browser, ByVal dirID As Integer, ByVal name As String, ByVal text As String) As JsonElement
        ' The parts mirror the upload widget's post: Action, the target DirID, and the file under
        ' the name "file" with its file name.
        Dim content As New MultipartFormDataContent()
        content.Add(New StringContent("FileUpload"), "Action")
        content.Add(New StringContent(dirID.ToString()), "DirID")
        content.Add(New ByteArrayContent(Encoding.UTF8.GetBytes(text)), "file", name)
        Dim page As WebPage = browser.Send(New HttpRequestMessage(HttpMethod.Post, "FileUpload.ashx") With {.Content = content})
        ' Refusals also come back with 200; the outcome is in RetVal inside "d".
        Assert.Equal(HttpStatusCode.OK, page.Status)
        Return JsonDocument.Parse(page.Body).RootElement.GetProperty("d")
    End Function

    Private Shared Function Actions(ByVal root As TestRoot) As List(Of String)
        ' Each log row is joined as "Action|DirPath|FileName|LoginID", ordered by LogID, so the
        ' list keeps the order rows were written.
        Return Db.Rows("SELECT Action, DirPath, FileName, LoginID FROM tblFMAccessLog WHERE RootID = @p0 ORDER BY LogID", root.RootID).Rows.Cast(Of DataRow) _
            .Select(Function(r) String.Join("|", r("Action"), r("DirPath"), r("FileName"), r("LoginID"))).ToList()
    End Function

    <Fact>
    Public Sub UploadStoresTheFileInTheFolderAndLogsU()
        ' jdoe holds add-only (3) and view (4), which is enough to upload into a folder with no
        ' name conflict.
        Dim root As New TestRoot(Grants("jdoe", "34"))
        Dim dirID As Integer = root.AddFolder("\A", Grants("jdoe", "34"))

        Dim d As JsonElement = Upload(New Browser("jdoe"), dirID, "a.txt", "hello")

        ' The test expects RetVal -1 for a completed upload.
        Assert.Equal(-1, d.GetProperty("RetVal").GetInt32())
        Assert.Equal("hello", File.ReadAllText(root.Disk("\A") & "/a.txt"))
        ' Exactly one "U" row is logged, for the folder's path and jdoe's LoginID.
        Assert.Equal({"U|\A|a.txt|" & Db.LoginID("jdoe")}, Actions(root))
    End Sub

    <Fact>
    Public Sub UploadOverAFileWithEditKeepsATempCopyThatReplaceFilePutsInPlace()
        ' jdoe holds edit (2) and view (4) on both the root and \A.
        Dim root As New TestRoot(Grants("jdoe", "24"))
        Dim dirID As Integer = root.AddFolder("\A", Grants("jdoe", "24"))
        root.WriteFile("\A", "a.txt", "old")
        Dim jdoe As New Browser("jdoe")

        Dim d As JsonElement = Upload(jdoe, dirID, "a.txt", "new")
        Assert.Equal(10002, d.GetProperty("RetVal").GetInt32())
        ' RetData holds three parts split on the bullet character U+2022: the target file's path,
        ' the root ID and the temp copy's path.
        Dim parts() As String = d.GetProperty("RetData").GetString().Split(ChrW(&H2022))
        Assert.Equal(CStr(root.RootID), parts(1))
        ' The temp path comes back with backslashes, so they are turned into slashes before
        ' reading it on this disk.
        Assert.Equal("new", File.ReadAllText(parts(2).Replace("\"c, "/"c)))
        Assert.Equal("old", File.ReadAllText(root.Disk("\A") & "/a.txt"))
        ' The conflict alone logs nothing; the log rows come only with ReplaceFile.
        Assert.Empty(Actions(root))

        Dim status As HttpStatusCode
        ' A temp copy that is gone leaves the file as it was.
        jdoe.Json("ReplaceFile", New With {.AbsPath = parts(0), .RootID = root.RootID, .TempAbsPath = parts(2) & "x"}, status)
        Assert.Equal(HttpStatusCode.Forbidden, status)
        Assert.Equal("old", File.ReadAllText(root.Disk("\A") & "/a.txt"))
        Dim replaced As JsonElement = jdoe.Json("ReplaceFile", New With {.AbsPath = parts(0), .RootID = root.RootID, .TempAbsPath = parts(2)}, status)
        ' Status and RetVal are compared together as one tuple.
        Assert.Equal((HttpStatusCode.OK, -1), (status, replaced.GetProperty("RetVal").GetInt32()))
        Assert.Equal("new", File.ReadAllText(root.Disk("\A") & "/a.txt"))
        Dim login As Integer = Db.LoginID("jdoe")
        ' Replacing logs "XF" before "U", both for the same file and user.
        Assert.Equal({"XF|\A|a.txt|" & login, "U|\A|a.txt|" & login}, Actions(root))
    End Sub

    <Fact>
    Public Sub UploadConflictWithAddOnlyOrWithoutRightAndReplaceOutsideTheRootAreRefused()
        ' jdoe holds add-only and view, but not edit, on a folder that already holds a.txt.
        Dim root As New TestRoot(Grants("jdoe", "34"))
        Dim dirID As Integer = root.AddFolder("\A", Grants("jdoe", "34"))
        root.WriteFile("\A", "a.txt", "old")

        Dim addOnly As JsonElement = Upload(New Browser("jdoe"), dirID, "a.txt", "new")
        Assert.Equal(10003, addOnly.GetProperty("RetVal").GetInt32())
        ' guest holds no right on the folder, and no b.txt may appear.
        Dim noRight As JsonElement = Upload(New Browser("guest"), dirID, "b.txt", "new")
        Assert.Equal(10001, noRight.GetProperty("RetVal").GetInt32())
        Assert.False(File.Exists(root.Disk("\A") & "/b.txt"))
        ' The same post without a file part is refused like a missing right.
        Dim noFile As New MultipartFormDataContent()
        noFile.Add(New StringContent("FileUpload"), "Action")
        noFile.Add(New StringContent(dirID.ToString()), "DirID")
        Dim empty As WebPage = New Browser("jdoe").Send(New HttpRequestMessage(HttpMethod.Post, "FileUpload.ashx") With {.Content = noFile})
        Assert.Equal(10001, JsonDocument.Parse(empty.Body).RootElement.GetProperty("d").GetProperty("RetVal").GetInt32())

        Dim other As New TestRoot(Grants("jdoe", "24"))
        other.WriteFile("", "c.txt", "temp")
        Dim status As HttpStatusCode
        ' AbsPath points into another root while RootID names this one; the temp path is a real
        ' file in this root. Both files must stay unchanged and nothing is logged.
        Dim outside As JsonElement = New Browser("jdoe").Json("ReplaceFile", New With {.AbsPath = other.Path & "\c.txt", .RootID = root.RootID, .TempAbsPath = root.Disk("\A") & "/a.txt"}, status)
        Assert.Equal((HttpStatusCode.Forbidden, 10099), (status, outside.GetProperty("RetVal").GetInt32()))
        Assert.Equal("temp", File.ReadAllText(other.Disk("") & "/c.txt"))
        Assert.Equal("old", File.ReadAllText(root.Disk("\A") & "/a.txt"))
        Assert.Empty(Actions(root))
    End Sub

End Class
