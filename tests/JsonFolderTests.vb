Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Text.Json
Imports Xunit

''' <summary>JSON.ashx: roots, folder tree, folder contents, create, move, rename, delete and resync.</summary>
Public Class JsonFolderTests

    ''' <summary>
    ''' Puts the actual RetVal and RetMsg into the failure text, so a wrong code shows the server's
    ''' own reason. The message is only checked for containing msgPart, so the surrounding wording
    ''' may change. In these tests -1 comes with the "successfully" messages, and the error codes
    ''' come with their own texts.
    ''' </summary>
    Private Shared Sub AssertReply(ByVal d As JsonElement, ByVal retVal As Integer, ByVal msgPart As String)
        Assert.True(retVal = d.GetProperty("RetVal").GetInt32(), "RetVal " & d.GetProperty("RetVal").GetInt32() & ": " & d.GetProperty("RetMsg").GetString())
        Assert.Contains(msgPart, d.GetProperty("RetMsg").GetString())
    End Sub

    ''' <summary>
    ''' Every list reply nests its table as RetData.Tbl.Rows. If any level is missing, GetProperty
    ''' throws, so a reply that carries only an error fails here instead of reading as an empty
    ''' list.
    ''' </summary>
    Private Shared Function Rows(ByVal d As JsonElement) As List(Of JsonElement)
        Return d.GetProperty("RetData").GetProperty("Tbl").GetProperty("Rows").EnumerateArray().ToList()
    End Function

    ''' <summary>
    ''' JsonElement.ToString gives the raw text of numbers, so counts such as NumOfChild are
    ''' compared as "1" or "0"; string values come back unquoted.
    ''' </summary>
    Private Shared Function Col(ByVal rows As List(Of JsonElement), ByVal name As String) As List(Of String)
        Return rows.Select(Function(r) r.GetProperty(name).ToString()).ToList()
    End Function

    ''' <summary>
    ''' Joins the folder's old-model rows as "Permission=Target" in Permission order, so two folders
    ''' compare equal only when their rows match, and a folder with no rows gives "".
    ''' </summary>
    Private Shared Function OldTargets(ByVal root As TestRoot, ByVal relPath As String) As String
        Dim t As DataTable = Db.Rows("SELECT Permission, Target FROM tblFMDirectoriesPermission WHERE RootID = @p0 AND DirectoryPath = @p1 ORDER BY Permission", root.RootID, relPath)
        Return String.Join("|", t.Rows.Cast(Of DataRow).Select(Function(r) r("Permission").ToString() & "=" & r("Target").ToString()))
    End Function

    ''' <summary>
    ''' Same idea for the new model: "id:permission" pairs sorted by grantee, then permission, so a
    ''' copied grant set compares equal to its source.
    ''' </summary>
    Private Shared Function NewGrants(ByVal dirID As Integer) As String
        Dim t As DataTable = Db.Rows("SELECT FMGroupIDOrLoginID, Permission FROM tblFMDirPermissions WHERE DirID = @p0 ORDER BY FMGroupIDOrLoginID, Permission", dirID)
        Return String.Join("|", t.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString() & ":" & r(1).ToString()))
    End Function

    ''' <summary>
    ''' Gives Nothing unless exactly one row matches, so both a removed folder and a duplicated one
    ''' fail a NotNull check. The RootID filter keeps a twin root's rows with the same path out.
    ''' </summary>
    Private Shared Function DirRow(ByVal root As TestRoot, ByVal relPath As String) As DataRow
        Dim t As DataTable = Db.Rows("SELECT DirID, ParentDirID FROM tblFMDirs WHERE RootID = @p0 AND DirectoryPath = @p1", root.RootID, relPath)
        Return If(t.Rows.Count = 1, t.Rows(0), Nothing)
    End Function

    ''' <summary>
    ''' One string per log row, in LogID order, so expected lists must follow the order of the
    ''' calls. An empty FileName still leaves the joining space, so folder entries end in a trailing
    ''' space.
    ''' </summary>
    Private Shared Function LogRows(ByVal root As TestRoot) As List(Of String)
        Dim t As DataTable = Db.Rows("SELECT LoginID, Action, DirPath, FileName FROM tblFMAccessLog WHERE RootID = @p0 ORDER BY LogID", root.RootID)
        Return t.Rows.Cast(Of DataRow).Select(Function(r) r("LoginID").ToString() & " " & r("Action").ToString() & " " & r("DirPath").ToString() & " " & r("FileName").ToString()).ToList()
    End Function

    ''' <summary>A second root holding the same folder paths, all granted to jdoe in both models.</summary>
    Private Shared Function Twin(ByVal ParamArray paths() As String) As TestRoot
        ' The root itself gets the grant too, not just its folders.
        Dim other As New TestRoot(Grants("jdoe", "12345"))
        For Each p As String In paths
            other.AddFolder(p, Grants("jdoe", "12345"))
        Next
        Return other
    End Function

    <Fact>
    Public Sub RootsAndFolderTreeFollowTheOldModel()
        Dim root As New TestRoot(Grants("jdoe", "1245"))
        Dim t As String = "\" & root.Name
        root.AddFolder(t, Grants("jdoe", "1245"))
        root.AddFolder(t & "\Docs", Grants("jdoe", "1245"))
        root.AddFolder(t & "\Docs\Sub", Grants("jdoe", "4"))
        root.AddFolder(t & "\Pics", Grants("jdoe", "4"))
        root.AddFolder(t & "\Hidden", Grants("guest", "4"))
        ' The twin puts three folders under Docs (Sub, X, Y) against one here. A count that
        ' ignored RootID would give 3 where 1 is expected below.
        Twin(t, t & "\Docs", t & "\Docs\Sub", t & "\Docs\X", t & "\Docs\Y")
        Dim jdoe As New Browser("jdoe")

        ' With a RootID, only that root is listed.
        Dim roots = Rows(jdoe.Json("GetRoots", New With {.RootID = root.RootID}))
        Assert.Equal({root.Name}, Col(roots, "RootName"))
        Assert.Equal(root.Path, roots(0).GetProperty("RootPath").GetString())
        ' With no RootID, every root the user may see is listed; the guest holds no grant on this
        ' root, so it must be absent for them.
        Assert.Contains(root.Name, Col(Rows(jdoe.Json("GetRoots", New Object())), "RootName"))
        Assert.DoesNotContain(root.Name, Col(Rows(New Browser("guest").Json("GetRoots", New Object())), "RootName"))

        ' An empty ParentDir gives the top level of the root, which is the single folder t.
        Assert.Equal({t}, Col(Rows(jdoe.Json("GetChildNodes", New With {.RootID = root.RootID, .ParentDir = ""})), "DirectoryPath"))
        Dim children = Rows(jdoe.Json("GetChildNodes", New With {.RootID = root.RootID, .ParentDir = t}))
        ' Hidden is granted only to guest, so jdoe sees just Docs and Pics. The test sorts the
        ' paths, so the order the server uses does not matter here.
        Assert.Equal({t & "\Docs", t & "\Pics"}, Col(children, "DirectoryPath").OrderBy(Function(s) s))
        ' Docs has one child (Sub) and Pics none; the twin's X and Y must not be counted.
        Assert.Equal({"1", "0"}, children.OrderBy(Function(r) r.GetProperty("DirectoryPath").GetString()).Select(Function(r) r.GetProperty("NumOfChild").ToString()))
        Assert.Equal({t & "\Docs\Sub"}, Col(Rows(jdoe.Json("GetChildNodes", New With {.RootID = root.RootID, .ParentDir = t & "\Docs"})), "DirectoryPath"))

        Dim details As JsonElement = jdoe.Json("GetFolderDetails", New With {.RootID = root.RootID, .DirectoryPath = t & "\Docs"})
        ' GetFolderDetails answers -1 and names the path it was asked about.
        AssertReply(details, -1, "Details for directory path: " & t & "\Docs")
        Dim row As JsonElement = Rows(details).Single()
        Assert.Equal(t, row.GetProperty("ParentDir").GetString())
        Assert.Equal("1", row.GetProperty("NumOfChild").ToString())
        Assert.Equal(root.Name, row.GetProperty("RootName").GetString())
        ' The empty path describes the root level, whose single child is t.
        Assert.Equal("1", Rows(jdoe.Json("GetFolderDetails", New With {.RootID = root.RootID, .DirectoryPath = ""})).Single().GetProperty("NumOfChild").ToString())
    End Sub

    <Fact>
    Public Sub FolderContentsListFoldersByRightAndFilesFromDisk()
        Dim root As New TestRoot(Grants("jdoe", "1245"))
        Dim t As String = "\" & root.Name
        root.AddFolder(t, Grants("jdoe", "1245"))
        root.AddFolder(t & "\Docs", Grants("jdoe", "1245"))
        root.AddFolder(t & "\Pics", Grants("jdoe", "4"))
        root.AddFolder(t & "\Hidden", Grants("guest", "4"))
        root.AddFolder(t & "\Docs\Sub", Grants("jdoe", "4"))
        ' A root made on the settings page has no share (5) rows; another root holds the same paths with theirs.
        Db.Exec("DELETE FROM tblFMDirectoriesPermission WHERE RootID = @p0 AND Permission = 5", root.RootID)
        Twin(t, t & "\Docs", t & "\Docs\X", t & "\Docs\Y")
        root.WriteFile(t, "a.txt", "hello")
        root.WriteFile(t, "b.pdf", "x")
        Dim jdoe As New Browser("jdoe")
        Dim status As HttpStatusCode

        ' Old model: folders the user may view, with Rights Edit•Add•Security, then the files on disk.
        Dim items = Rows(jdoe.Json("GetFolderItems", New With {.RootID = root.RootID, .DirectoryPath = t}))
        ' Folders are compared in the order returned: Docs before Pics, with Hidden left out.
        ' Files are sorted by the test first, since the order they are read from disk is not
        ' fixed.
        Assert.Equal({"Docs", "Pics"}, Col(items.Where(Function(r) r.GetProperty("Type").GetString() = "folder").ToList(), "Name"))
        Assert.Equal({"a.txt", "b.pdf"}, Col(items.Where(Function(r) r.GetProperty("Type").GetString() = "file").ToList(), "Name").OrderBy(Function(n) n))
        ' Rights joins three Y/N flags with the bullet character ChrW(8226). Docs, granted "1245",
        ' gives Y, N, Y, while Pics, granted only "4", gives N, N, N.
        Assert.Equal("Y" & ChrW(8226) & "N" & ChrW(8226) & "Y", items(0).GetProperty("Rights").GetString())
        Assert.Equal("N" & ChrW(8226) & "N" & ChrW(8226) & "N", items(1).GetProperty("Rights").GetString())
        ' items(0) and items(1) are Docs and Pics, as the checks above fix the folder rows ahead
        ' of the files.
        Assert.Equal({"1", "0"}, {items(0), items(1)}.Select(Function(r) r.GetProperty("NumOfChild").ToString()))
        Dim txt As JsonElement = items.First(Function(r) r.GetProperty("Name").GetString() = "a.txt")
        Assert.Equal("Text Document", txt.GetProperty("Desc").GetString())
        ' The download link carries the folder path URL-encoded, with the backslash as %5c,
        ' followed by the file name.
        Assert.Equal("FileUpload.ashx?Action=DownloadFile&RID=" & root.RootID & "&FID=%5c" & root.Name & "&FN=a.txt", txt.GetProperty("DLink").GetString())
        ' A path that climbs above the root is rejected with RetVal 1 and HTTP 403.
        AssertReply(jdoe.Json("GetFolderItems", New With {.RootID = root.RootID, .DirectoryPath = "\..\.."}, status), 1, "Directory path not found.")
        Assert.Equal(HttpStatusCode.Forbidden, status)

        ' New model: the granted folders with their DirID and rights, then the files.
        Dim d As JsonElement = jdoe.Json("GetDirItems", New With {.DirID = root.DirID(t)})
        AssertReply(d, -1, "Files & Directories for ")
        Dim dirItems = Rows(d)
        Assert.Equal({"Docs", "Pics"}, Col(dirItems.Where(Function(r) r.GetProperty("Type").GetString() = "folder").ToList(), "Name"))
        Assert.Equal({"a.txt", "b.pdf"}, Col(dirItems.Where(Function(r) r.GetProperty("Type").GetString() = "file").ToList(), "Name").OrderBy(Function(n) n))
        ' Rows of the new model carry the folder's DirID, so the client can go on by id.
        Assert.Equal(root.DirID(t & "\Docs"), dirItems(0).GetProperty("DirID").GetInt32())
        ' Grant "1245" on Docs yields every flag but Add. Grant "4" on Pics yields View alone, as
        ' the next line shows.
        Assert.Equal({"1", "1", "0", "1", "1"}, {"Security", "Edit", "Add", "View", "Share"}.Select(Function(c) dirItems(0).GetProperty(c).ToString()))
        Assert.Equal({"0", "0", "0", "1", "0"}, {"Security", "Edit", "Add", "View", "Share"}.Select(Function(c) dirItems(1).GetProperty(c).ToString()))
        Assert.Equal({"1", "0"}, {dirItems(0), dirItems(1)}.Select(Function(r) r.GetProperty("NumOfChild").ToString()))

        ' The folder stays registered but is gone from disk. The new model answers 10098 with 403,
        ' and the old one answers 10099.
        Directory.Delete(root.Disk(t & "\Pics"))
        AssertReply(jdoe.Json("GetDirItems", New With {.DirID = root.DirID(t & "\Pics")}, status), 10098, "Folder does not exists physically.")
        Assert.Equal(HttpStatusCode.Forbidden, status)
        AssertReply(jdoe.Json("GetFolderItems", New With {.RootID = root.RootID, .DirectoryPath = t & "\Pics"}, status), 10099, "AJAX Error")
        ' A folder the user may not view is not listed, files included.
        root.WriteFile(t & "\Hidden", "h.txt", "h")
        ' Writing a file into Hidden makes sure the refusal comes from the missing grant, not from
        ' an empty folder.
        AssertReply(jdoe.Json("GetFolderItems", New With {.RootID = root.RootID, .DirectoryPath = t & "\Hidden"}, status), 1, "permission")

        ' The raw-body form of the request (no form field) keeps an encoded "&" in the data.
        root.AddFolder(t & "\Docs\Sub\R&D", Grants("jdoe", "4"))
        root.WriteFile(t & "\Docs\Sub\R&D", "r.txt", "r")
        ' Backslashes are doubled for the JSON string. Uri.EscapeDataString then turns "&" into
        ' %26, so the whole JSON stays one "data" value.
        Dim body As String = "data=" & Uri.EscapeDataString("{""RootID"":" & root.RootID & ",""DirectoryPath"":""" & (t & "\Docs\Sub\R&D").Replace("\", "\\") & """}")
        ' StringContent is sent as text/plain, not as form fields, which exercises the path that
        ' reads the raw request body.
        Dim raw As WebPage = jdoe.Send(New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Post, "JSON.ashx?Action=GetFolderItems") With {.Content = New Net.Http.StringContent(body)})
        ' The raw reply wraps its payload in "d", so it is read from there before taking the rows.
        Assert.Equal({"r.txt"}, Col(Rows(JsonDocument.Parse(raw.Body).RootElement.GetProperty("d")), "Name"))
    End Sub

    <Fact>
    Public Sub CreateFoldersInBothModels()
        ' jdoe holds "1245" and guest only "4", which makes guest's create attempt below fail
        ' while jdoe's succeeds.
        Dim root As New TestRoot(Grants("jdoe", "1245", "guest", "4"))
        Dim t As String = "\" & root.Name
        root.AddFolder(t, Grants("jdoe", "1245", "guest", "4"))
        root.AddFolder(t & "\Docs", Grants("jdoe", "1245", "guest", "4"))
        ' The twin already holds Docs\New2. CreateNewFolder2 must still create it in this root,
        ' and the twin's row must survive.
        Dim other As TestRoot = Twin(t, t & "\Docs", t & "\Docs\New2")
        Dim jdoe As New Browser("jdoe")
        Dim status As HttpStatusCode

        ' Old model: the new folder copies its parent's targets.
        AssertReply(jdoe.Json("CreateNewFolder", New With {.RootID = root.RootID, .DirectoryPath = t & "\Docs", .NewFoldername = "New1"}), -1, "Folder New1 created successfully.")
        Assert.True(Directory.Exists(root.Disk(t & "\Docs\New1")))
        ' The new folder's target rows must equal its parent's, row for row.
        Assert.Equal(OldTargets(root, t & "\Docs"), OldTargets(root, t & "\Docs\New1"))
        ' A second create with the same name gives 10005 and 403 and leaves the first folder
        ' alone.
        AssertReply(jdoe.Json("CreateNewFolder", New With {.RootID = root.RootID, .DirectoryPath = t & "\Docs", .NewFoldername = "New1"}, status), 10005, "There is already a similar folder")
        Assert.Equal(HttpStatusCode.Forbidden, status)
        ' A name with ":" gives 10002, and nothing is created on disk.
        AssertReply(jdoe.Json("CreateNewFolder", New With {.RootID = root.RootID, .DirectoryPath = t & "\Docs", .NewFoldername = "a:b"}), 10002, "cannot contain")
        ' A parent path outside the root gives RetVal 1.
        AssertReply(jdoe.Json("CreateNewFolder", New With {.RootID = root.RootID, .DirectoryPath = "\..", .NewFoldername = "Out"}), 1, "Directory path not found.")
        ' Guest has only grant "4", so the create fails with 10004 and no folder appears.
        AssertReply(New Browser("guest").Json("CreateNewFolder", New With {.RootID = root.RootID, .DirectoryPath = t & "\Docs", .NewFoldername = "G1"}), 10004, "Error creating new folder.")
        Assert.False(Directory.Exists(root.Disk(t & "\Docs\G1")))
        Assert.False(Directory.Exists(root.Disk(t & "\Docs\a:b")))

        ' New model: CreateNewFolder2 by parent DirID, with the parent's grants.
        Dim docsID As Integer = root.DirID(t & "\Docs")
        ' The parent is given by DirID instead of a path; the reply names the new folder.
        AssertReply(jdoe.Json("CreateNewFolder2", New With {.RootID = root.RootID, .DirID = docsID, .NewFoldername = "New2"}), -1, "Folder New2 created successfully.")
        Assert.True(Directory.Exists(root.Disk(t & "\Docs\New2")))
        Dim row As DataRow = DirRow(root, t & "\Docs\New2")
        ' The new row links to Docs through ParentDirID.
        Assert.Equal(docsID, CInt(row("ParentDirID")))
        ' The grant set is copied from the parent, so both joined strings match.
        Assert.Equal(NewGrants(docsID), NewGrants(CInt(row("DirID"))))
        Assert.NotNull(DirRow(other, t & "\Docs\New2"))
        ' "|" is rejected in the new model with the same code as ":" in the old one.
        AssertReply(jdoe.Json("CreateNewFolder2", New With {.RootID = root.RootID, .DirID = docsID, .NewFoldername = "x|y"}), 10002, "cannot contain")

        ' BuildPath creates each missing part and answers the last one's DirID.
        Dim built As JsonElement = jdoe.Json("BuildPath", New With {.RootID = root.RootID, .RelPath = t & "\Docs\B1\B2"})
        AssertReply(built, -1, "Directory created")
        Assert.True(Directory.Exists(root.Disk(t & "\Docs\B1\B2")))
        Dim b1 As DataRow = DirRow(root, t & "\Docs\B1")
        ' B1 hangs under Docs and B2 under B1, so each new level links to the one made just before
        ' it.
        Assert.Equal(docsID, CInt(b1("ParentDirID")))
        Assert.Equal(CInt(b1("DirID")), CInt(DirRow(root, t & "\Docs\B1\B2")("ParentDirID")))
        ' RetData here is the plain DirID of the deepest folder as a string, not a table.
        Assert.Equal(root.DirID(t & "\Docs\B1\B2").ToString(), built.GetProperty("RetData").GetString())
        ' The deepest new folder inherits the nearest existing ancestor's grants, here those of
        ' Docs.
        Assert.Equal(NewGrants(docsID), NewGrants(root.DirID(t & "\Docs\B1\B2")))
        ' The path climbs out through "..", giving 10098 and 403, and nothing may be made next to
        ' the root on disk.
        AssertReply(jdoe.Json("BuildPath", New With {.RootID = root.RootID, .RelPath = t & "\Docs\..\..\Out"}, status), 10098, "Invalid folder path.")
        Assert.False(Directory.Exists(root.Path & "/../Out"))
    End Sub

    <Fact>
    Public Sub MoveFilesAndFoldersInBothModels()
        Dim root As New TestRoot(Grants("jdoe", "1245", "guest", "4"))
        Dim t As String = "\" & root.Name
        ' The twin is made first and holds Src\F2 and Dest, so moving F2 in this root must not
        ' reparent the twin's F2.
        Dim other As TestRoot = Twin(t, t & "\Src", t & "\Src\F2", t & "\Dest")
        root.AddFolder(t, Grants("jdoe", "1245", "guest", "4"))
        root.AddFolder(t & "\Src", Grants("jdoe", "1245", "guest", "4"))
        root.AddFolder(t & "\Src\F1", Grants("jdoe", "1245"))
        root.AddFolder(t & "\Src\F1\Deep", Grants("jdoe", "1245"))
        root.AddFolder(t & "\Src\F2", Grants("jdoe", "1245"))
        Dim destID As Integer = root.AddFolder(t & "\Dest", Grants("jdoe", "1245"))
        ' c.txt exists in both Src and Dest with different contents, for the collision case at the
        ' end.
        root.WriteFile(t & "\Src", "a.txt", "a")
        root.WriteFile(t & "\Src", "b.txt", "b")
        root.WriteFile(t & "\Dest", "c.txt", "dest")
        root.WriteFile(t & "\Src", "c.txt", "src")
        Dim jdoe As New Browser("jdoe")
        ' lid opens every expected log row.
        Dim lid As Integer = Db.LoginID("jdoe")

        ' Old model
        AssertReply(jdoe.Json("MoveItem", New With {.ItemType = "file", .OldRootID = root.RootID, .OldDir = t & "\Src", .FileName = "a.txt", .NewRootID = root.RootID, .NewDir = t & "\Dest"}), -1, "The file was moved successfully.")
        Assert.True(File.Exists(root.Disk(t & "\Dest") & "/a.txt"))
        Assert.False(File.Exists(root.Disk(t & "\Src") & "/a.txt"))
        ' F1 holds Deep, so a folder move must carry its subfolders along.
        AssertReply(jdoe.Json("MoveItem", New With {.ItemType = "folder", .OldRootID = root.RootID, .OldDir = t & "\Src", .FileName = "F1", .NewRootID = root.RootID, .NewDir = t & "\Dest"}), -1, "The folder was moved successfully.")
        Assert.True(Directory.Exists(root.Disk(t & "\Dest\F1\Deep")))
        ' Deep's target rows move to the new path, and none remain under the old Src\F1.
        Assert.NotEqual("", OldTargets(root, t & "\Dest\F1\Deep"))
        Assert.Equal("", OldTargets(root, t & "\Src\F1"))

        ' New model
        AssertReply(jdoe.Json("MoveItem2", New With {.ItemType = "file", .OldRootID = root.RootID, .OldDir = t & "\Src", .FileName = "b.txt", .NewRootID = root.RootID, .NewDir = t & "\Dest"}), -1, "The file was moved successfully.")
        Assert.True(File.Exists(root.Disk(t & "\Dest") & "/b.txt"))
        Dim f2ID As Integer = root.DirID(t & "\Src\F2")
        AssertReply(jdoe.Json("MoveItem2", New With {.ItemType = "folder", .OldRootID = root.RootID, .OldDir = t & "\Src", .FileName = "F2", .NewRootID = root.RootID, .NewDir = t & "\Dest"}), -1, "The folder was moved successfully.")
        Assert.True(Directory.Exists(root.Disk(t & "\Dest\F2")))
        Dim moved As DataRow = DirRow(root, t & "\Dest\F2")
        ' A new-model move keeps the folder's DirID and only sets its ParentDirID to Dest.
        Assert.Equal(f2ID, CInt(moved("DirID")))
        Assert.Equal(destID, CInt(moved("ParentDirID")))
        ' The twin's F2, at the same path, stays under the twin's Src.
        Assert.Equal(other.DirID(t & "\Src"), CInt(DirRow(other, t & "\Src\F2")("ParentDirID")))

        ' Moves are logged as MF (file: destination folder, then name) and MD (folder: its new
        ' path, with an empty name), in call order.
        Assert.Equal({lid & " MF " & t & "\Dest a.txt", lid & " MD " & t & "\Dest\F1 ", lid & " MF " & t & "\Dest b.txt", lid & " MD " & t & "\Dest\F2 "}, LogRows(root))

        ' Destination exists, no right on the source, source missing
        AssertReply(jdoe.Json("MoveItem2", New With {.ItemType = "file", .OldRootID = root.RootID, .OldDir = t & "\Src", .FileName = "c.txt", .NewRootID = root.RootID, .NewDir = t & "\Dest"}), 10002, "already exists in the destination")
        ' Guest holds only grant "4" on Src, so moving the file is refused with 10004.
        AssertReply(New Browser("guest").Json("MoveItem", New With {.ItemType = "file", .OldRootID = root.RootID, .OldDir = t & "\Src", .FileName = "c.txt", .NewRootID = root.RootID, .NewDir = t}), 10004, "You do not have enough permission to access the file.")
        AssertReply(jdoe.Json("MoveItem2", New With {.ItemType = "folder", .OldRootID = root.RootID, .OldDir = t & "\Src", .FileName = "Gone", .NewRootID = root.RootID, .NewDir = t & "\Dest"}), 10005, "does not exist")
        ' None of the failed moves touched the source file.
        Assert.Equal("src", File.ReadAllText(root.Disk(t & "\Src") & "/c.txt"))
    End Sub

    <Fact>
    Public Sub RenameFilesAndFoldersInBothModels()
        Dim root As New TestRoot(Grants("jdoe", "1245", "guest", "4"))
        Dim t As String = "\" & root.Name
        ' The twin holds Docs\Old2, so renaming Old2 here must leave the twin's row under its own
        ' Docs.
        Dim other As TestRoot = Twin(t, t & "\Docs", t & "\Docs\Old2")
        root.AddFolder(t, Grants("jdoe", "1245", "guest", "4"))
        root.AddFolder(t & "\Docs", Grants("jdoe", "1245", "guest", "4"))
        root.AddFolder(t & "\Docs\Old1", Grants("jdoe", "1245"))
        root.AddFolder(t & "\Docs\Old2", Grants("jdoe", "1245"))
        root.AddFolder(t & "\Docs\Taken", Grants("jdoe", "1245"))
        root.WriteFile(t & "\Docs", "a.txt", "a")
        root.WriteFile(t & "\Docs", "b.txt", "b")
        Dim jdoe As New Browser("jdoe")
        Dim lid As Integer = Db.LoginID("jdoe")
        Dim status As HttpStatusCode

        AssertReply(jdoe.Json("RenameItem", New With {.ItmType = "folder", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .OldName = "Old1", .NewName = "New1"}), -1, "The folder was renamed successfully.")
        Assert.True(Directory.Exists(root.Disk(t & "\Docs\New1")))
        ' The old-model rows follow the folder to its new name.
        Assert.NotEqual("", OldTargets(root, t & "\Docs\New1"))
        AssertReply(jdoe.Json("RenameItem", New With {.ItmType = "file", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .OldName = "a.txt", .NewName = "a2.txt"}), -1, "The file was renamed successfully.")
        Assert.True(File.Exists(root.Disk(t & "\Docs") & "/a2.txt"))

        Dim old2ID As Integer = root.DirID(t & "\Docs\Old2")
        AssertReply(jdoe.Json("RenameItem2", New With {.ItmType = "folder", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .OldName = "Old2", .NewName = "New2"}), -1, "The folder was renamed successfully.")
        Assert.True(Directory.Exists(root.Disk(t & "\Docs\New2")))
        ' A rename keeps the DirID and drops the row at the old path; the parent stays Docs.
        Assert.Equal(old2ID, CInt(DirRow(root, t & "\Docs\New2")("DirID")))
        Assert.Null(DirRow(root, t & "\Docs\Old2"))
        Assert.Equal(root.DirID(t & "\Docs"), CInt(DirRow(root, t & "\Docs\New2")("ParentDirID")))
        Assert.Equal(other.DirID(t & "\Docs"), CInt(DirRow(other, t & "\Docs\Old2")("ParentDirID")))
        AssertReply(jdoe.Json("RenameItem2", New With {.ItmType = "file", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .OldName = "b.txt", .NewName = "b2.txt"}), -1, "The file was renamed successfully.")
        Assert.True(File.Exists(root.Disk(t & "\Docs") & "/b2.txt"))

        ' Renames are logged with the same MD and MF codes as moves, using the new path or name.
        Assert.Equal({lid & " MD " & t & "\Docs\New1 ", lid & " MF " & t & "\Docs a2.txt", lid & " MD " & t & "\Docs\New2 ", lid & " MF " & t & "\Docs b2.txt"}, LogRows(root))

        ' Name taken, bad name, missing file, no right
        AssertReply(jdoe.Json("RenameItem2", New With {.ItmType = "folder", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .OldName = "New2", .NewName = "Taken"}, status), 10002, "already exists")
        Assert.Equal(HttpStatusCode.Forbidden, status)
        ' The old model answers a "/" in the name with 10003.
        AssertReply(jdoe.Json("RenameItem", New With {.ItmType = "folder", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .OldName = "New1", .NewName = "x/y"}), 10003, "Folder contains invalid characters.")
        AssertReply(jdoe.Json("RenameItem", New With {.ItmType = "file", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .OldName = "none.txt", .NewName = "n.txt"}), 10002, "does not exists")
        ' Guest, holding only "4", cannot rename and gets 10002.
        AssertReply(New Browser("guest").Json("RenameItem2", New With {.ItmType = "file", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .OldName = "b2.txt", .NewName = "g.txt"}), 10002, "You do not have enough permission")
        ' None of the failed renames changed anything on disk.
        Assert.True(Directory.Exists(root.Disk(t & "\Docs\New1")))
        Assert.True(File.Exists(root.Disk(t & "\Docs") & "/b2.txt"))
    End Sub

    <Fact>
    Public Sub DeleteFilesAndFoldersInBothModels()
        Dim root As New TestRoot(Grants("jdoe", "1245", "guest", "4"))
        Dim t As String = "\" & root.Name
        root.AddFolder(t, Grants("jdoe", "1245", "guest", "4"))
        root.AddFolder(t & "\Docs", Grants("jdoe", "1245", "guest", "4"))
        ' E1 and E2 stay empty so that they can be deleted; Full holds c.txt and is granted to
        ' guest as well.
        root.AddFolder(t & "\Docs\E1", Grants("jdoe", "1245"))
        root.AddFolder(t & "\Docs\E2", Grants("jdoe", "1245"))
        root.AddFolder(t & "\Docs\Full", Grants("jdoe", "1245", "guest", "4"))
        root.WriteFile(t & "\Docs", "a.txt", "a")
        root.WriteFile(t & "\Docs", "b.txt", "b")
        root.WriteFile(t & "\Docs\Full", "c.txt", "c")
        Dim jdoe As New Browser("jdoe")
        Dim lid As Integer = Db.LoginID("jdoe")

        AssertReply(jdoe.Json("DeleteItem", New With {.ItmType = "folder", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .FileName = "E1"}), -1, "The folder was deleted successfully.")
        Assert.False(Directory.Exists(root.Disk(t & "\Docs\E1")))
        ' Deleting the folder also removes its old-model rows.
        Assert.Equal("", OldTargets(root, t & "\Docs\E1"))
        AssertReply(jdoe.Json("DeleteItem", New With {.ItmType = "file", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .FileName = "a.txt"}), -1, "The file was deleted successfully.")
        Assert.False(File.Exists(root.Disk(t & "\Docs") & "/a.txt"))
        AssertReply(jdoe.Json("DeleteItem2", New With {.ItmType = "folder", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .FileName = "E2"}), -1, "The folder was deleted successfully.")
        Assert.False(Directory.Exists(root.Disk(t & "\Docs\E2")))
        ' In the new model the folder's registry row goes with it.
        Assert.Null(DirRow(root, t & "\Docs\E2"))
        AssertReply(jdoe.Json("DeleteItem2", New With {.ItmType = "file", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .FileName = "b.txt"}), -1, "The file was deleted successfully.")
        Assert.False(File.Exists(root.Disk(t & "\Docs") & "/b.txt"))

        ' Deletions are logged as XD and XF, with the same layout as moves.
        Assert.Equal({lid & " XD " & t & "\Docs\E1 ", lid & " XF " & t & "\Docs a.txt", lid & " XD " & t & "\Docs\E2 ", lid & " XF " & t & "\Docs b.txt"}, LogRows(root))

        ' Not empty, no right, missing file
        AssertReply(jdoe.Json("DeleteItem2", New With {.ItmType = "folder", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .FileName = "Full"}), 10001, "is not empty")
        ' Guest, with only "4" on Full, cannot delete c.txt and gets 10002.
        AssertReply(New Browser("guest").Json("DeleteItem", New With {.ItmType = "file", .RootID = root.RootID, .DirectoryPath = t & "\Docs\Full", .FileName = "c.txt"}), 10002, "you do not have enough permission")
        AssertReply(jdoe.Json("DeleteItem2", New With {.ItmType = "file", .RootID = root.RootID, .DirectoryPath = t & "\Docs", .FileName = "none.txt"}), 10002, "does not exists")
        ' The failed deletes leave Full and its file in place.
        Assert.True(File.Exists(root.Disk(t & "\Docs\Full") & "/c.txt"))
        Assert.NotNull(DirRow(root, t & "\Docs\Full"))
    End Sub

    <Fact>
    Public Sub RefreshDirectoryRegistersFoldersFoundOnDisk()
        Dim root As New TestRoot(Grants("jdoe", "1245"))
        Dim t As String = "\" & root.Name
        root.AddFolder(t, Grants("jdoe", "1245"))
        ' Docs gets "124", without 5, and its folders found on disk must take exactly this set.
        Dim docsID As Integer = root.AddFolder(t & "\Docs", Grants("jdoe", "124"))
        ' CreateDirectory also makes the missing N1, so the refresh meets a folder nested two
        ' levels deep.
        Directory.CreateDirectory(root.Disk(t & "\Docs\N1\N2"))
        Directory.CreateDirectory(root.Disk(t & "\Docs\N3"))
        ' Other lies beside Docs, outside the refreshed path, and must stay unregistered.
        Directory.CreateDirectory(root.Disk(t & "\Other"))

        AssertReply(New Browser("jdoe").Json("RefreshDirectory", New With {.RootID = root.RootID, .RelPath = t & "\Docs"}), -1, "Folder refreshed successfully.")
        Dim n1 As DataRow = DirRow(root, t & "\Docs\N1")
        Assert.Equal(docsID, CInt(n1("ParentDirID")))
        ' N2 links to N1 and N1 to Docs, so the refresh walks the tree level by level.
        Assert.Equal(CInt(n1("DirID")), CInt(DirRow(root, t & "\Docs\N1\N2")("ParentDirID")))
        Assert.Equal(docsID, CInt(DirRow(root, t & "\Docs\N3")("ParentDirID")))
        ' Even the nested N2 takes Docs's grants.
        Assert.Equal(NewGrants(docsID), NewGrants(root.DirID(t & "\Docs\N1\N2")))
        Assert.Null(DirRow(root, t & "\Other"))
        ' The refresh must not add a second row for Docs itself.
        Assert.Equal(1, CInt(Db.Scalar("SELECT COUNT(*) FROM tblFMDirs WHERE RootID = @p0 AND DirectoryPath = @p1", root.RootID, t & "\Docs")))

        ' A folder the service cannot resync: missing on disk, or outside the root.
        Dim status As HttpStatusCode
        ' A folder missing from disk gives 10004 with 403, and so does a path outside the root.
        AssertReply(New Browser("jdoe").Json("RefreshDirectory", New With {.RootID = root.RootID, .RelPath = t & "\Missing"}, status), 10004, "Unable to request refresh of folder.")
        Assert.Equal(HttpStatusCode.Forbidden, status)
        AssertReply(New Browser("jdoe").Json("RefreshDirectory", New With {.RootID = root.RootID, .RelPath = "\..\.."}), 10004, "Unable to request refresh of folder.")
    End Sub

End Class
