Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' Pages that need a signed-in user: FMAdmin.aspx, Settings_Roots.aspx,
' FM_editFolderPermissions.aspx, saveDefaultRoot.aspx.
Public Class SignInTests

    ''' <summary>
    ''' Reads the Target text of one row in tblFMDirectoriesPermission, the model where each
    ''' root-relative folder has one row per permission digit and Target strings grantees together
    ''' as "{name};" pieces.
    ''' </summary>
    Private Shared Function Target(ByVal root As TestRoot, ByVal relPath As String, ByVal perm As Integer) As String
        Return CStr(Db.Scalar("SELECT Target FROM tblFMDirectoriesPermission WHERE RootID = @p0 AND DirectoryPath = @p1 AND Permission = @p2", root.RootID, relPath, perm))
    End Function

    ''' <summary>
    ''' The path is escaped because it holds backslashes and may hold '&amp;'; the empty path
    ''' addresses the root itself, so the URL ends in "DirectoryPath=".
    ''' </summary>
    Private Shared Function PermissionsUrl(ByVal root As TestRoot, ByVal relPath As String) As String
        Return "FM_editFolderPermissions.aspx?RootID=" & root.RootID & "&DirectoryPath=" & Uri.EscapeDataString(relPath)
    End Function

    <Fact>
    Public Sub AdminRoleIsSwitchedOnAndOff()
        ' guest may only view (4) and jdoe holds no grant at all, so jdoe is refused until the
        ' admin role is switched on.
        Dim root As New TestRoot(Grants("guest", "4"))
        Dim jdoe As New Browser("jdoe")
        Assert.Contains("You are not allowed to access this folder", jdoe.Get(PermissionsUrl(root, "")).Body)

        ' The role is switched by a postback from FMAdmin.aspx in this Browser's session, so later
        ' requests from the same Browser see it and requests from other Browsers do not.
        Dim admin As WebPage = jdoe.PostBack(jdoe.Get("FMAdmin.aspx"), Nothing, "btnChangeRole")
        Assert.Equal(HttpStatusCode.OK, admin.Status)
        Dim page As WebPage = jdoe.Get(PermissionsUrl(root, ""))
        Assert.DoesNotContain("You are not allowed", page.Body)
        ' The view box must list the seeded grantee, so the admin sees the stored rows rather than
        ' an empty form.
        Assert.Contains("{guest};", page.Fields()("txtViewTarget"))

        ' Posting the same button again, from the page kept after the first switch, turns the role
        ' off and the refusal comes back.
        jdoe.PostBack(admin, Nothing, "btnChangeRole")
        Assert.Contains("You are not allowed to access this folder", jdoe.Get(PermissionsUrl(root, "")).Body)
    End Sub

    <Fact>
    Public Sub FolderPermissionsAreShownAndSavedForSubFolders()
        ' jdoe holds security, edit, view and share (1, 2, 4, 5) but not add-only (3), on the root
        ' and on \Sub alike.
        Dim root As New TestRoot(Grants("jdoe", "1245"))
        root.AddFolder("\Sub", Grants("jdoe", "1245"))
        Dim jdoe As New Browser("jdoe")
        Dim page As WebPage = jdoe.Get(PermissionsUrl(root, ""))
        Dim shown As Dictionary(Of String, String) = page.Fields()
        Assert.Equal("{jdoe};", shown("txtSecurityTarget"))
        Assert.Equal("{jdoe};", shown("txtEditTarget"))
        ' A digit with no grantees is shown as an empty box, not as an empty pair of braces.
        Assert.Equal("", shown("txtAddOnlyTarget"))
        Assert.Equal("{jdoe};", shown("txtViewTarget"))

        ' Only add-only changes; chkApplySub carries the save into \Sub, and __EVENTTARGET names
        ' btnOK the way a script-driven postback does.
        Dim saved As WebPage = jdoe.PostBack(page, New Dictionary(Of String, String) From {
            {"txtAddOnlyTarget", "{guest};"}, {"chkApplySub", "on"}, {"__EVENTTARGET", "btnOK"}})
        Assert.Contains("Permissions updated successfully.", saved.Body)
        ' The test expects guest to be added to add-only and also to view (row 4 becomes
        ' "{jdoe};{guest};"), while security and share keep only jdoe, in both folders.
        For Each relPath As String In {"", "\Sub"}
            Assert.Equal("{guest};", Target(root, relPath, 3))
            Assert.Equal("{jdoe};{guest};", Target(root, relPath, 4))
            Assert.Equal("{jdoe};", Target(root, relPath, 1))
            Assert.Equal("{jdoe};", Target(root, relPath, 5))
        Next

        ' The folder list links each folder to this page; without the box ticked only that folder changes.
        Dim list As WebPage = jdoe.Post("viewFolder_ajax.aspx", New Dictionary(Of String, String) From {{"RootID", CStr(root.RootID)}, {"Path", ""}})
        ' The match stops at the first quote or angle bracket so that only the href value is kept;
        ' the first such link on the root's listing is expected to lead to \Sub.
        Dim link As Match = Regex.Match(list.Body, "FM_editFolderPermissions\.aspx\?[^'""<>]*")
        Assert.True(link.Success)
        ' Links in HTML carry "&amp;" for "&", so decoding restores a usable query string.
        page = jdoe.Get(WebUtility.HtmlDecode(link.Value))
        Assert.Contains("\Sub", page.Body)
        ' This save leaves chkApplySub out, so only the opened folder should change.
        Assert.Contains("Permissions updated successfully.", jdoe.PostBack(page, New Dictionary(Of String, String) From {
            {"txtEditTarget", "{jdoe};{Staff};"}, {"__EVENTTARGET", "btnOK"}}).Body)
        ' \Sub gains Staff for edit while the root keeps jdoe alone, because the box was not
        ' ticked.
        Assert.Equal("{jdoe};{Staff};", Target(root, "\Sub", 2))
        Assert.Equal("{jdoe};", Target(root, "", 2))
    End Sub

    <Fact>
    Public Sub FolderPermissionsRefuseEmptySecurityAndUsersWithoutTheRight()
        Dim root As New TestRoot(Grants("jdoe", "1245"))
        Dim jdoe As New Browser("jdoe")
        ' Clearing the security box is refused with a warning, and the stored security row must
        ' stay as it was.
        Dim page As WebPage = jdoe.PostBack(jdoe.Get(PermissionsUrl(root, "")), New Dictionary(Of String, String) From {
            {"txtSecurityTarget", ""}, {"__EVENTTARGET", "btnOK"}})
        Assert.Contains("no one can edit this folder's security settings ever again", page.Body)
        Assert.Equal("{jdoe};", Target(root, "", 1))

        ' guest holds no security right on the root, so the page refuses it.
        Assert.Contains("You are not allowed to access this folder", New Browser("guest").Get(PermissionsUrl(root, "")).Body)
        ' A refused visit writes no rows, and the path is shown as text.
        Dim unknown As WebPage = New Browser("guest").Get(PermissionsUrl(root, "\R&D"))
        Assert.Contains("\R&amp;D", unknown.Body)
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM tblFMDirectoriesPermission WHERE RootID = @p0 AND DirectoryPath = '\R&D'", root.RootID)))
        ' Opening the page with no query at all gives its own message instead of a refusal.
        Assert.Contains("No RootID supplied", jdoe.Get("FM_editFolderPermissions.aspx").Body)
    End Sub

    <Fact>
    Public Sub DefaultRootIsSavedForAUserWhoMayViewIt()
        ' Both roots let jdoe view; the second is pushed to DispOrder 99 so that it is not the one
        ' opened by default when no root is saved.
        Dim first As New TestRoot(Grants("jdoe", "4"))
        Dim root As New TestRoot(Grants("jdoe", "4"))
        Db.Exec("UPDATE tblFMRoots SET DispOrder = 99 WHERE RootID = @p0", root.RootID)
        Dim jdoe As New Browser("jdoe")
        ' The default root is saved by a plain GET; the page reports the outcome in the hidden
        ' hMsg field.
        Dim page As WebPage = jdoe.Get("saveDefaultRoot.aspx?RootID=" & root.RootID)
        Assert.Equal("'" & root.Name & ":' saved as default root.", page.Fields()("hMsg"))
        ' The cookie is named defaultRootId and holds the root ID as text.
        Assert.Equal(CStr(root.RootID), jdoe.Cookies.GetCookies(New Uri(Browser.BaseUrl))("defaultRootId").Value)
        ' The cookie must outlive the session by more than thirty days.
        Assert.True(jdoe.Cookies.GetCookies(New Uri(Browser.BaseUrl))("defaultRootId").Expires > Date.Now.AddDays(30))
        ' FM_viewFolder.aspx without RootID opens the saved root, and the first one once it may no longer be viewed.
        Assert.Equal(CStr(root.RootID), jdoe.Get("FM_viewFolder.aspx").Fields()("hRoot"))
        ' Only the string model's view row is emptied here; that alone is expected to stop jdoe
        ' viewing the saved root.
        Db.Exec("UPDATE tblFMDirectoriesPermission SET Target = '' WHERE RootID = @p0 AND Permission = 4", root.RootID)
        ' With the saved root no longer viewable, FM_viewFolder.aspx must open some other root
        ' instead.
        Assert.NotEqual(CStr(root.RootID), jdoe.Get("FM_viewFolder.aspx").Fields()("hRoot"))

        Dim guest As New Browser("guest")
        ' guest has no grant on the root, so saving is refused and the message names the root.
        page = guest.Get("saveDefaultRoot.aspx?RootID=" & root.RootID)
        Assert.Equal("You do not have enough permission to view " & root.Name & ":", page.Fields()("hMsg"))
        ' The cookie collection's indexer yields Nothing for a name that was never set, so this
        ' checks that no cookie was written.
        Assert.Null(guest.Cookies.GetCookies(New Uri(Browser.BaseUrl))("defaultRootId"))
    End Sub

    <Fact>
    Public Sub RootsAreListedAddedEditedAndDeleted()
        ' A root made beforehand must appear in the admin's list of roots.
        Dim existing As New TestRoot(Grants("jdoe", "4"))
        Dim admin As New Browser("admin")
        Dim page As WebPage = admin.Get("Settings_Roots.aspx")
        Assert.Contains(existing.Name, page.Body)

        ' A random suffix keeps names unique across test runs that share the database.
        Dim name As String = "N" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim path As String = TestRoot.Base & "/" & name
        ' The folder is created on disk first so the new root points at a real directory.
        Directory.CreateDirectory(path)
        page = admin.PostBack(page, New Dictionary(Of String, String) From {{"txtNewRootName", name}, {"txtNewRootPath", path}}, "btnAdd")
        Assert.Contains(name, page.Body)
        Dim rootID As Integer = CInt(Db.Scalar("SELECT RootID FROM tblFMRoots WHERE RootName = @p0 AND RootPath = @p1", name, path))
        ' A root added from the page gets root rows for digits 1 to 4 only, with no share row.
        Assert.Equal("1,2,3,4", String.Join(",", Db.Rows("SELECT Permission FROM tblFMDirectoriesPermission WHERE RootID = @p0 AND DirectoryPath = N'' ORDER BY Permission", rootID).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)))))

        ' The root's permissions button leads to FM_editFolderPermissions.aspx for the root.
        Dim go As WebPage = admin.PostBack(page, Nothing, SettingsTests.RowButton(page, name, "Root Permissions"))
        ' Found is a 302; redirects are not followed by Browser, so the target can be read from
        ' Location.
        Assert.Equal(HttpStatusCode.Found, go.Status)
        ' The redirect ends with an empty DirectoryPath, which addresses the root itself.
        Assert.EndsWith("FM_editFolderPermissions.aspx?RootID=" & rootID & "&DirectoryPath=", go.Location)

        ' Edit switches the grid row into edit mode; the text box inside the grid has a prefixed
        ' name, so NameFor looks it up.
        page = admin.PostBack(page, Nothing, SettingsTests.RowButton(page, name, "Edit"))
        page = admin.PostBack(page, New Dictionary(Of String, String) From {{page.NameFor("txtRootName"), name & "x"}}, SettingsTests.RowButton(page, name, "Update"))
        Assert.Contains(name & "x", page.Body)
        Assert.Equal(name & "x", CStr(Db.Scalar("SELECT RootName FROM tblFMRoots WHERE RootID = @p0", rootID)))

        ' The row is now found by its new name, since the update renamed it.
        page = admin.PostBack(page, Nothing, SettingsTests.RowButton(page, name & "x", "Delete"))
        Assert.DoesNotContain(name & "x", page.Body)
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM tblFMRoots WHERE RootID = @p0", rootID)))
    End Sub

    <Fact>
    Public Sub RootWithoutPermissionRowsGetsItsPlaceholders()
        Dim name As String = "P" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' The root is inserted straight into the table with no permission rows and no folder on
        ' disk.
        Dim rootID As Integer = CInt(Db.Scalar("INSERT INTO tblFMRoots (RootName, RootPath, DispOrder) VALUES (@p0, @p1, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", name, TestRoot.Base & "/" & name))
        Dim page As WebPage = New Browser("admin").Get("Settings_Roots.aspx")
        ' Opening the list warns about the missing rows and also writes four placeholder rows for
        ' the root.
        Assert.Contains("the root permissions are missing", page.Body)
        Assert.Equal(4, CInt(Db.Scalar("SELECT COUNT(*) FROM tblFMDirectoriesPermission WHERE RootID = @p0 AND DirectoryPath = N''", rootID)))
    End Sub

    <Fact>
    Public Sub ResyncRebuildsTheRootsFolderRowsFromDisk()
        ' \Kept exists in the database and on disk, \Gone only in the database once its folder is
        ' deleted, and \New\Deep only on disk.
        Dim root As New TestRoot(Grants("jdoe", "1245"))
        root.AddFolder("\Kept", Grants("guest", "4"))
        root.AddFolder("\Gone", Grants("jdoe", "4"))
        Directory.Delete(root.Disk("\Gone"))
        Directory.CreateDirectory(root.Disk("\New\Deep"))

        Dim admin As New Browser("admin")
        Dim page As WebPage = admin.Get("Settings_Roots.aspx")
        ' Resync is a button in the root's grid row, found by the root's name.
        page = admin.PostBack(page, Nothing, SettingsTests.RowButton(page, root.Name, "Resync"))
        Assert.Contains("Resync completed!", page.Body)

        ' DISTINCT leaves one entry per folder; the root's empty path sorts first, so the joined
        ' text starts with a comma.
        Dim paths As String = String.Join(",", Db.Rows("SELECT DISTINCT DirectoryPath FROM tblFMDirectoriesPermission WHERE RootID = @p0 ORDER BY DirectoryPath", root.RootID).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))))
        ' \Gone is dropped, and \New is added along with \New\Deep even though only the deeper
        ' folder was created explicitly.
        Assert.Equal(",\Kept,\New,\New\Deep", paths)
        ' A folder that existed before keeps its own grants through the resync.
        Assert.Equal("{guest};", Target(root, "\Kept", 4))
        ' A folder found only on disk gets the root's security grantees.
        Assert.Equal("{jdoe};", Target(root, "\New\Deep", 1))
    End Sub

End Class
