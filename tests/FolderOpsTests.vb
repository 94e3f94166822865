Imports System.Data
Imports System.IO
Imports Xunit

''' <summary>New folder, rename, move and delete through their popups.</summary>
Public Class FolderOpsTests

    Private Shared Function Url(ByVal page As String, ByVal root As TestRoot, ByVal dir As String, Optional ByVal folder As String = Nothing) As String
        ' The Folder parameter is left out when it is Nothing, as for newFolder.aspx, which needs
        ' only the parent; Uri.EscapeDataString turns "&" in a name into %26 so it cannot split
        ' the query.
        Return page & "?RootID=" & root.RootID & If(folder Is Nothing, "", "&Folder=" & Uri.EscapeDataString(folder)) & "&DirectoryPath=" & Uri.EscapeDataString(dir)
    End Function

    ''' <summary>The old model's rows of a folder: Permission -> Target.</summary>
    Private Shared Function OldRows(ByVal root As TestRoot, ByVal relPath As String) As Dictionary(Of Integer, String)
        ' Maps each permission row's Permission number to its Target. ToDictionary throws if a
        ' folder has two rows with the same Permission. Comparing two of these dictionaries checks
        ' that a folder got its parent's rows.
        Return Db.Rows("SELECT Permission, Target FROM tblFMDirectoriesPermission WHERE RootID = @p0 AND DirectoryPath = @p1", root.RootID, relPath).Rows.Cast(Of DataRow) _
            .ToDictionary(Function(r) CInt(r("Permission")), Function(r) CStr(r("Target")))
    End Function

    Private Shared Function LogRows(ByVal root As TestRoot) As List(Of (Action As String, DirPath As String, LoginID As Integer))
        ' The tuples let tests compare whole log rows in one assert; the query has no ORDER BY,
        ' and each test expects at most one row.
        Return Db.Rows("SELECT Action, DirPath, LoginID FROM tblFMAccessLog WHERE RootID = @p0", root.RootID).Rows.Cast(Of DataRow) _
            .Select(Function(r) (CStr(r("Action")), CStr(r("DirPath")), CInt(r("LoginID")))).ToList()
    End Function

    Private Shared Function Name(ByVal text As String) As Dictionary(Of String, String)
        ' Fills the name box that the new-folder and rename-folder forms share.
        Return New Dictionary(Of String, String) From {{"txtNewFolderName", text}}
    End Function

    <Fact>
    Public Sub NewFolderIsCreatedOnDiskWithTheParentsTargets()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        Dim browser As New Browser("jdoe")

        Dim form As WebPage = browser.Get(Url("newFolder.aspx", root, "\A"))
        ' Posts the name "New" under \A through the Create button.
        Dim done As WebPage = browser.PostBack(form, Name("New"), "btnCreate")

        Assert.Contains("The folder was created successfully.", done.Body)
        Assert.True(Directory.Exists(root.Disk("\A\New")))
        ' The new folder's rows equal its parent's, and the Target for Permission 2 is exactly
        ' "{jdoe};".
        Assert.Equal(OldRows(root, "\A"), OldRows(root, "\A\New"))
        Assert.Equal("{jdoe};", OldRows(root, "\A\New")(2))
        ' It opens for its maker, with Upload on the toolbar.
        Dim view As WebPage = browser.Get("FM_viewFolder.aspx?RootID=" & root.RootID & "&path=" & Uri.EscapeDataString("\A\New"))
        Assert.Contains("loadFiles(true)", view.Body)
        Assert.Contains("id=""tb_Upload""", view.Body)
    End Sub

    <Fact>
    Public Sub NewFolderThatExistsOnDiskOnlyIsInsertedIntoTheDatabase()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        ' The folder is made directly on disk, so it has no database rows yet.
        Directory.CreateDirectory(root.Disk("\Old"))
        Dim browser As New Browser("jdoe")

        Dim form As WebPage = browser.Get(Url("newFolder.aspx", root, ""))
        Dim ask As WebPage = browser.PostBack(form, Name("Old"), "btnCreate")
        ' Instead of creating the folder, the page offers an Insert button for the one already on
        ' disk.
        Assert.Contains("btnInsert", ask.Body)
        ' Posting back from the offer page keeps its view state, so the Insert handler still knows
        ' which folder to register.
        Dim done As WebPage = browser.PostBack(ask, Nothing, "btnInsert")

        Assert.Contains("The folder was inserted successfully.", done.Body)
        Assert.Equal(OldRows(root, ""), OldRows(root, "\Old"))
        ' Insert copies the root's five rows to \Old.
        Assert.Equal(5, OldRows(root, "\Old").Count)
        ' Now that the rows exist, the same name is refused as already existing.
        Dim again As WebPage = browser.PostBack(browser.Get(Url("newFolder.aspx", root, "")), Name("Old"), "btnCreate")
        Assert.Contains("The sub-folder 'Old' already exists, please try a different name.", again.Body)
    End Sub

    <Fact>
    Public Sub NewFolderRefusesABadNameAnExistingNameAndNoRight()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "4"))
        Dim browser As New Browser("jdoe")

        ' Each refusal uses a fresh form: a colon in the name, an existing sibling, and a parent
        ' where jdoe holds only "4".
        Dim bad As WebPage = browser.PostBack(browser.Get(Url("newFolder.aspx", root, "")), Name("x:y"), "btnCreate")
        Assert.Contains("A folder name cannot contain any of the following characters", bad.Body)
        Dim exists As WebPage = browser.PostBack(browser.Get(Url("newFolder.aspx", root, "")), Name("A"), "btnCreate")
        Assert.Contains("The sub-folder 'A' already exists, please try a different name.", exists.Body)
        Dim noRight As WebPage = browser.PostBack(browser.Get(Url("newFolder.aspx", root, "\A")), Name("X"), "btnCreate")
        Assert.Contains("You do not have permissions to create a directory here.", noRight.Body)

        ' After the three refusals the root still holds only A, and A is empty, so none of them
        ' touched the disk.
        Assert.Equal({"A"}, Directory.GetDirectories(root.Disk("")).Select(Function(d) Path.GetFileName(d)).ToArray())
        Assert.Empty(Directory.GetDirectories(root.Disk("\A")))
    End Sub

    <Fact>
    Public Sub RenameFolderRenamesItOnDiskAndInTheDatabaseAndLogsMD()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        ' \A\Sub holds only "4" yet moves with its parent, and its rows must follow it to \B\Sub.
        root.AddFolder("\A\Sub", Grants("jdoe", "4"))
        Dim browser As New Browser("jdoe")

        Dim form As WebPage = browser.Get(Url("renameFolder.aspx", root, "", "A"))
        Assert.Equal("A", form.Fields()("txtNewFolderName"))
        ' The box starts with the current name, and posting "B" renames \A at the root.
        Dim done As WebPage = browser.PostBack(form, Name("B"), "btnRename")

        Assert.Contains("The folder was renamed successfully.", done.Body)
        Assert.False(Directory.Exists(root.Disk("\A")))
        Assert.True(Directory.Exists(root.Disk("\B\Sub")))
        ' No rows remain under the old path, and \B and \B\Sub keep five rows each.
        Assert.Empty(OldRows(root, "\A"))
        Assert.Equal(5, OldRows(root, "\B").Count)
        Assert.Equal(5, OldRows(root, "\B\Sub").Count)
        ' A single MD row with the new path is logged.
        Assert.Equal({("MD", "\B", Db.LoginID("jdoe"))}, LogRows(root))
        ' Renaming B to C shows that the records are found under their new path.
        Assert.Contains("The folder was renamed successfully.", browser.PostBack(browser.Get(Url("renameFolder.aspx", root, "", "B")), Name("C"), "btnRename").Body)
    End Sub

    <Fact>
    Public Sub RenameFolderRefusesAnExistingNameABadNameAndNoRight()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        root.AddFolder("\C", Grants("jdoe", "24"))
        root.AddFolder("\R", Grants("jdoe", "4"))
        Dim browser As New Browser("jdoe")

        Dim exists As WebPage = browser.PostBack(browser.Get(Url("renameFolder.aspx", root, "", "A")), Name("C"), "btnRename")
        Assert.Contains("The folder 'C' already exists, please try a different name.", exists.Body)
        ' A star in the name is refused by the same character check that new folders use.
        Dim bad As WebPage = browser.PostBack(browser.Get(Url("renameFolder.aspx", root, "", "A")), Name("x*y"), "btnRename")
        Assert.Contains("A folder name cannot contain any of the following characters", bad.Body)
        ' \R holds only "4", too little to rename it.
        Dim noRight As WebPage = browser.PostBack(browser.Get(Url("renameFolder.aspx", root, "", "R")), Name("S"), "btnRename")
        Assert.Contains("You do not have enough permission to rename this folder.", noRight.Body)

        Assert.True(Directory.Exists(root.Disk("\A")) AndAlso Directory.Exists(root.Disk("\R")))
        ' No refusal logs a row, and both folders remain on disk.
        Assert.Empty(LogRows(root))
    End Sub

    <Fact>
    Public Sub MoveFolderMovesItToTheTypedDestinationAndLogsMD()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        root.AddFolder("\Dest", Grants("jdoe", "24"))
        Dim browser As New Browser("jdoe")

        Dim form As WebPage = browser.Get(Url("moveFolder.aspx", root, "", "A"))
        ' The move form shows the current location, starting with the root name and a colon.
        Assert.Contains(root.Name & ":", form.Body)
        Dim done As WebPage = browser.PostBack(form, New Dictionary(Of String, String) From {{"txtNewParent", root.Name & ":\Dest"}}, "btnMove")

        Assert.Contains("The folder was moved successfully.", done.Body)
        Assert.False(Directory.Exists(root.Disk("\A")))
        Assert.True(Directory.Exists(root.Disk("\Dest\A")))
        ' The rows move with the folder, five of them under \Dest\A, and the MD row names the new
        ' path.
        Assert.Empty(OldRows(root, "\A"))
        Assert.Equal(5, OldRows(root, "\Dest\A").Count)
        Assert.Equal({("MD", "\Dest\A", Db.LoginID("jdoe"))}, LogRows(root))
        ' Renaming at the new location confirms that the records were moved, not copied.
        Assert.Contains("The folder was renamed successfully.", browser.PostBack(browser.Get(Url("renameFolder.aspx", root, "\Dest", "A")), Name("A2"), "btnRename").Body)
    End Sub

    <Fact>
    Public Sub MoveFolderRefusesABadDestinationAndNoRightThere()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        root.AddFolder("\ReadOnly", Grants("jdoe", "4"))
        Dim browser As New Browser("jdoe")

        ' "\Dest" lacks the "root name:" prefix, so it is refused as invalid.
        Dim bad As WebPage = browser.PostBack(browser.Get(Url("moveFolder.aspx", root, "", "A")), New Dictionary(Of String, String) From {{"txtNewParent", "\Dest"}}, "btnMove")
        Assert.Contains("The destination directory provided is invalid, please try again.", bad.Body)
        ' \ReadOnly holds only "4", so the move refuses it as a destination.
        Dim noRight As WebPage = browser.PostBack(browser.Get(Url("moveFolder.aspx", root, "", "A")), New Dictionary(Of String, String) From {{"txtNewParent", root.Name & ":\ReadOnly"}}, "btnMove")
        Assert.Contains("You do not have enough permission to access the destination directory.", noRight.Body)

        Assert.True(Directory.Exists(root.Disk("\A")))
        Assert.Empty(LogRows(root))
    End Sub

    <Fact>
    Public Sub DeleteFolderRemovesItFromDiskAndDatabaseAndLogsXD()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        ' \A\Empty has no files or subfolders; the refusal test below shows a folder with content
        ' cannot be deleted.
        root.AddFolder("\A\Empty", Grants("jdoe", "24"))
        Dim browser As New Browser("jdoe")

        Dim form As WebPage = browser.Get(Url("FM_deleteFolder.aspx", root, "\A", "Empty"))
        ' Only the Delete button is clicked, with no field changes.
        Dim done As WebPage = browser.PostBack(form, Nothing, "btnDelete")

        Assert.Contains("The folder was deleted successfully.", done.Body)
        Assert.False(Directory.Exists(root.Disk("\A\Empty")))
        Assert.Empty(OldRows(root, "\A\Empty"))
        ' tblFMDirs is checked as well as the permission rows, so the delete must clear both
        ' tables for the folder.
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM tblFMDirs WHERE RootID = @p0 AND DirectoryPath = @p1", root.RootID, "\A\Empty")))
        Assert.Equal({("XD", "\A\Empty", Db.LoginID("jdoe"))}, LogRows(root))
    End Sub

    <Fact>
    Public Sub DeleteFolderMissingOnDiskDeletesItsRecord()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        ' The ampersand tests both the query escaping in Url and the HTML encoding in the page;
        ' the folder is then removed from disk, which leaves only its rows.
        root.AddFolder("\Gone&Co", Grants("jdoe", "24"))
        Directory.Delete(root.Disk("\Gone&Co"))
        Dim browser As New Browser("jdoe")

        ' The first Delete finds nothing on disk and offers to remove the database record instead.
        Dim offer As WebPage = browser.PostBack(browser.Get(Url("FM_deleteFolder.aspx", root, "", "Gone&Co")), Nothing, "btnDelete")
        Assert.Contains("no longer exists on disk", offer.Body)
        Assert.Contains("Gone&amp;Co", offer.Body)
        ' btnDelFromDB on the offer page removes the folder's rows, while the root's own five
        ' stay.
        Dim done As WebPage = browser.PostBack(offer, Nothing, "btnDelFromDB")

        Assert.Contains("The folder was deleted successfully.", done.Body)
        Assert.Empty(OldRows(root, "\Gone&Co"))
        Assert.Equal(5, OldRows(root, "").Count)
    End Sub

    <Fact>
    Public Sub DeleteFolderRefusesAFolderThatIsNotEmptyAndNoRight()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\Full", Grants("jdoe", "24"))
        ' One file makes \Full not empty, and jdoe holds only "4" on \ReadOnly, so both deletes
        ' are refused.
        root.WriteFile("\Full", "a.txt", "a")
        root.AddFolder("\ReadOnly", Grants("jdoe", "4"))
        Dim browser As New Browser("jdoe")

        Dim full As WebPage = browser.PostBack(browser.Get(Url("FM_deleteFolder.aspx", root, "", "Full")), Nothing, "btnDelete")
        Assert.Contains("the folder you are trying to delete is not empty", full.Body)
        Dim noRight As WebPage = browser.PostBack(browser.Get(Url("FM_deleteFolder.aspx", root, "", "ReadOnly")), Nothing, "btnDelete")
        Assert.Contains("you do not have enough permission to delete this folder", noRight.Body)

        Assert.True(Directory.Exists(root.Disk("\Full")) AndAlso Directory.Exists(root.Disk("\ReadOnly")))
        ' A refused delete keeps the folder's rows and logs nothing.
        Assert.Equal(5, OldRows(root, "\Full").Count)
        Assert.Empty(LogRows(root))
    End Sub

End Class
