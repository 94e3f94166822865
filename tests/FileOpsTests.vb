Imports System.Data
Imports System.IO
Imports Xunit

''' <summary>File rename, move and delete through their popups.</summary>
Public Class FileOpsTests

    Private Shared Function LogRows(ByVal root As TestRoot) As DataTable
        ' There is no ORDER BY here, so tests expect either a single row or none.
        Return Db.Rows("SELECT LoginID, DirPath, FileName, Action, Details FROM tblFMAccessLog WHERE RootID = @p0", root.RootID)
    End Function

    Private Shared Function Url(ByVal page As String, ByVal root As TestRoot, ByVal dir As String, ByVal file As String) As String
        ' The file and folder are escaped, so "\A" travels as %5CA; an empty dir names the root
        ' folder.
        Return page & "?File=" & Uri.EscapeDataString(file) & "&RootID=" & root.RootID & "&DirectoryPath=" & Uri.EscapeDataString(dir)
    End Function

    <Fact>
    Public Sub RenameFileRenamesItOnDiskAndLogsMF()
        ' jdoe holds "24" on the root and on \A; other tests lower this to "4" to show a refusal.
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        root.WriteFile("\A", "a.txt", "hello")
        Dim browser As New Browser("jdoe")

        ' The rename box starts filled with the current name.
        Dim form As WebPage = browser.Get(Url("renameFile.aspx", root, "\A", "a.txt"))
        Assert.Equal("a.txt", form.Fields()("txtNewFileName"))
        ' The third argument names the button, so the postback runs its click handler with the new
        ' name in txtNewFileName.
        Dim done As WebPage = browser.PostBack(form, New Dictionary(Of String, String) From {{"txtNewFileName", "b.txt"}}, "btnRename")

        Assert.Contains("The file was renamed successfully.", done.Body)
        Assert.False(File.Exists(root.Disk("\A") & "/a.txt"))
        Assert.Equal("hello", File.ReadAllText(root.Disk("\A") & "/b.txt"))
        Dim row As DataRow = LogRows(root).Rows.Cast(Of DataRow).Single()
        ' The log row records the new name and the same folder.
        Assert.Equal(("MF", "\A", "b.txt", Db.LoginID("jdoe")), (CStr(row("Action")), CStr(row("DirPath")), CStr(row("FileName")), CInt(row("LoginID"))))
    End Sub

    <Fact>
    Public Sub RenameFileToAnExistingNameIsRefused()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.WriteFile("", "a.txt", "a")
        root.WriteFile("", "b.txt", "b")
        Dim browser As New Browser("jdoe")

        Dim form As WebPage = browser.Get(Url("renameFile.aspx", root, "", "a.txt"))
        ' Renaming a.txt onto b.txt must fail without overwriting: both contents stay and no row
        ' is logged.
        Dim again As WebPage = browser.PostBack(form, New Dictionary(Of String, String) From {{"txtNewFileName", "b.txt"}}, "btnRename")

        Assert.Contains("The file 'b.txt' already exists, please try a different name.", again.Body)
        Assert.Equal("a", File.ReadAllText(root.Disk("") & "/a.txt"))
        Assert.Equal("b", File.ReadAllText(root.Disk("") & "/b.txt"))
        Assert.Equal(0, LogRows(root).Rows.Count)
    End Sub

    <Fact>
    Public Sub MoveFileMovesItToTheTypedFolderAndLogsMF()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        root.AddFolder("\B", Grants("jdoe", "24"))
        root.WriteFile("\A", "a.txt", "hello")
        Dim browser As New Browser("jdoe")

        Dim form As WebPage = browser.Get(Url("moveFile.aspx", root, "\A", "a.txt"))
        ' The form shows the current location as root name, colon and path, and it offers the
        ' directory picker.
        Assert.Contains(root.Name & ":\A", form.Body)
        Assert.Contains("dirPickerWin.aspx", form.Body)
        ' The destination is typed in the same "root name:path" form that the picker fills in.
        Dim done As WebPage = browser.PostBack(form, New Dictionary(Of String, String) From {{"txtNewParent", root.Name & ":\B"}}, "btnMove")

        Assert.Contains("The file was moved successfully.", done.Body)
        Assert.False(File.Exists(root.Disk("\A") & "/a.txt"))
        Assert.Equal("hello", File.ReadAllText(root.Disk("\B") & "/a.txt"))
        Dim row As DataRow = LogRows(root).Rows.Cast(Of DataRow).Single()
        ' For a move, the log row carries the destination folder, not the source.
        Assert.Equal(("MF", "\B", "a.txt", Db.LoginID("jdoe")), (CStr(row("Action")), CStr(row("DirPath")), CStr(row("FileName")), CInt(row("LoginID"))))
    End Sub

    <Fact>
    Public Sub MoveFileIntoAFolderWithoutEditRightIsRefused()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        ' \B holds only "4", so jdoe may edit in \A but not in \B; the move is refused and the
        ' file stays where it was.
        root.AddFolder("\B", Grants("jdoe", "4"))
        root.WriteFile("\A", "a.txt", "hello")
        Dim browser As New Browser("jdoe")

        Dim form As WebPage = browser.Get(Url("moveFile.aspx", root, "\A", "a.txt"))
        Dim refused As WebPage = browser.PostBack(form, New Dictionary(Of String, String) From {{"txtNewParent", root.Name & ":\B"}}, "btnMove")

        Assert.Contains("You do not have enough permission to move the file.", refused.Body)
        Assert.True(File.Exists(root.Disk("\A") & "/a.txt"))
        Assert.False(File.Exists(root.Disk("\B") & "/a.txt"))
        Assert.Equal(0, LogRows(root).Rows.Count)
    End Sub

    <Fact>
    Public Sub DeleteFileDeletesItFromDiskAndLogsXF()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.AddFolder("\A", Grants("jdoe", "24"))
        root.WriteFile("\A", "a.txt", "hello")
        Dim browser As New Browser("jdoe")

        Dim form As WebPage = browser.Get(Url("deleteFile.aspx", root, "\A", "a.txt"))
        Assert.Contains("a.txt", form.Body)
        ' Passing Nothing as the field set posts the form unchanged, with only the button click.
        Dim done As WebPage = browser.PostBack(form, Nothing, "btnDelete")

        Assert.Contains("The file was deleted successfully.", done.Body)
        Assert.False(File.Exists(root.Disk("\A") & "/a.txt"))
        Dim row As DataRow = LogRows(root).Rows.Cast(Of DataRow).Single()
        ' A delete logs XF with the folder the file was in.
        Assert.Equal(("XF", "\A", "a.txt", Db.LoginID("jdoe")), (CStr(row("Action")), CStr(row("DirPath")), CStr(row("FileName")), CInt(row("LoginID"))))
    End Sub

    <Fact>
    Public Sub DeleteFileThatIsGoneSaysSo()
        Dim root As New TestRoot(Grants("jdoe", "24"))
        root.WriteFile("", "a.txt", "hello")
        Dim browser As New Browser("jdoe")

        Dim form As WebPage = browser.Get(Url("deleteFile.aspx", root, "", "a.txt"))
        ' The file disappears between loading the form and confirming, so the delete handler
        ' itself must notice that it is gone.
        File.Delete(root.Disk("") & "/a.txt")
        Dim refused As WebPage = browser.PostBack(form, Nothing, "btnDelete")

        Assert.Contains("The file you are trying to delete does not exists.", refused.Body)
        ' The failed delete logs no row.
        Assert.Equal(0, LogRows(root).Rows.Count)
    End Sub

End Class
