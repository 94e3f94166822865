Imports System.Data
Imports System.Net
Imports System.Text.Json
Imports Xunit

''' <summary>JSON.ashx: permissions, access log, root sizes and the profile.</summary>
Public Class JsonPermissionTests

    ''' <summary>
    ''' Separator between the five Y/N flags that GetUserPermission returns in RetData, as the joins
    ''' in PermissionReadsReturnWhatIsStored build it.
    ''' </summary>
    Private Shared ReadOnly Bullet As String = ChrW(&H2022)

    ''' <summary>
    ''' Every table-shaped JSON.ashx reply nests its rows under RetData.Tbl.Rows; GetProperty throws
    ''' KeyNotFoundException when any level is absent, so a reply without a table fails the calling
    ''' test here instead of yielding an empty list.
    ''' </summary>
    Private Shared Function Rows(ByVal d As JsonElement) As List(Of JsonElement)
        Return d.GetProperty("RetData").GetProperty("Tbl").GetProperty("Rows").EnumerateArray().ToList()
    End Function

    ''' <summary>
    ''' A JSON null becomes Nothing and any other kind becomes its text, so a numeric Permission
    ''' value 4 and a string "4" both compare equal to "4".
    ''' </summary>
    Private Shared Function Str(ByVal row As JsonElement, ByVal name As String) As String
        Dim v As JsonElement = row.GetProperty(name)
        Return If(v.ValueKind = JsonValueKind.Null, Nothing, v.ToString())
    End Function

    ''' <summary>Names of the folders the user sees in the root (old model, GetFolderItems).</summary>
    Private Shared Function OldModelFolders(ByVal user As String, ByVal root As TestRoot) As List(Of String)
        ' An empty DirectoryPath addresses the root itself, so the list holds the root's direct
        ' children.
        Dim d As JsonElement = New Browser(user).Json("GetFolderItems", New With {.RootID = root.RootID, .DirectoryPath = ""})
        ' Rows of other types, such as files, are dropped so only folder names are compared.
        Return Rows(d).Where(Function(r) Str(r, "Type") = "folder").Select(Function(r) Str(r, "Name")).ToList()
    End Function

    ''' <summary>Names of the folders the user sees in the root (new model, GetDirItems).</summary>
    Private Shared Function NewModelFolders(ByVal user As String, ByVal dirID As Integer) As List(Of String)
        ' The folder is addressed by its DirID instead of by root and path as in the old model.
        Dim d As JsonElement = New Browser(user).Json("GetDirItems", New With {.DirID = dirID})
        Return Rows(d).Where(Function(r) Str(r, "Type") = "folder").Select(Function(r) Str(r, "Name")).ToList()
    End Function

    <Fact>
    Public Sub PermissionReadsReturnWhatIsStored()
        ' The grant strings given here are what the permission reads below must echo.
        Dim root As New TestRoot(Grants("admin", "1245", "jdoe", "24"))

        Dim mine As JsonElement = New Browser("jdoe").Json("GetUserPermission", New With {.RootID = root.RootID, .DirectoryPath = ""})
        ' jdoe's grant "24" reads back as Y, N, Y, N, N joined by the bullet; guest, not named in
        ' the grants, reads all N.
        Assert.Equal(String.Join(Bullet, "Y", "N", "Y", "N", "N"), mine.GetProperty("RetData").GetString())
        Dim guests As JsonElement = New Browser("guest").Json("GetUserPermission", New With {.RootID = root.RootID})
        Assert.Equal(String.Join(Bullet, "N", "N", "N", "N", "N"), guests.GetProperty("RetData").GetString())

        Dim stored As List(Of JsonElement) = Rows(New Browser("jdoe").Json("GetFolderPermissions", New With {.RootID = root.RootID, .DirectoryPath = ""}))
        ' Keyed by the Permission column; ToDictionary throws on a repeated key, so this also
        ' requires one stored row per permission value.
        Dim targets As Dictionary(Of String, String) = stored.ToDictionary(Function(r) Str(r, "Permission"), Function(r) Str(r, "Target"))
        ' Target holds each name in braces followed by ";": permission 1 has only admin, 4 has
        ' both, and 3, granted to nobody, is still stored with an empty target instead of being
        ' left out.
        Assert.Equal("{admin};", targets("1"))
        Assert.Equal("{admin};{jdoe};", targets("4"))
        Assert.Equal("", targets("3"))

        ' The choices mix persons and groups, each with its name in braces as Val; a person's Txt
        ' is the login's DispName, read from tblSecLogins so it is not hard-coded.
        Dim choices As List(Of JsonElement) = Rows(New Browser("jdoe").Json("GetPermissionGroupsNPersons", New Object()))
        Assert.Contains(choices, Function(r) Str(r, "Val") = "{jdoe}" AndAlso Str(r, "Txt") = CStr(Db.Scalar("SELECT DispName FROM tblSecLogins WHERE UserName = 'jdoe'")))
        Assert.Contains(choices, Function(r) Str(r, "Val") = "{Staff}" AndAlso Str(r, "Txt") = "Staff")
    End Sub

    <Fact>
    Public Sub UpdatePermissionGivesAndTakesViewInTheOldModel()
        Dim root As New TestRoot(Grants("admin", "1245", "jdoe", "4"))
        ' Sub is granted to admin alone, so jdoe, granted only on the root, must not see it before
        ' the update.
        root.AddFolder("\Sub", Grants("admin", "1245"))
        Assert.DoesNotContain("Sub", OldModelFolders("jdoe", root))
        Dim admin As New Browser("admin")
        Dim status As HttpStatusCode

        ' The five lists replace the folder's targets; jdoe is named only in EditPerm.
        Dim d As JsonElement = admin.Json("UpdatePermission", New With {.RootID = root.RootID, .DirectoryPath = "\Sub", .ApplyAll = False,
            .SecPerm = New String() {"{admin}"}, .EditPerm = New String() {"{admin}", "{jdoe}"}, .AddPerm = New String() {}, .SharePerm = New String() {},
            .ViewPerm = New String() {"{guest}"}}, status)
        ' Success is HTTP 200 with RetVal -1; status is filled in by the call.
        Assert.Equal((HttpStatusCode.OK, -1), (status, d.GetProperty("RetVal").GetInt32()))
        ' The stored permission-4 target lists the view entry first, then both edit entries,
        ' joined by ";" without the trailing ";" the seeded rows carry (compare "{admin};{jdoe};"
        ' above); jdoe reaches it only through the edit list.
        Assert.Equal("{guest};{admin};{jdoe}", CStr(Db.Scalar("SELECT Target FROM tblFMDirectoriesPermission WHERE RootID = @p0 AND DirectoryPath = '\Sub' AND Permission = 4", root.RootID)))
        Assert.Contains("Sub", OldModelFolders("jdoe", root))

        ' Posting empty edit and view lists with the same security list takes jdoe's sight of Sub
        ' away again; the reply is not checked, only its effect on the listing.
        admin.Json("UpdatePermission", New With {.RootID = root.RootID, .DirectoryPath = "\Sub", .ApplyAll = False,
            .SecPerm = New String() {"{admin}"}, .EditPerm = New String() {}, .AddPerm = New String() {}, .SharePerm = New String() {},
            .ViewPerm = New String() {}})
        Assert.DoesNotContain("Sub", OldModelFolders("jdoe", root))
    End Sub

    <Fact>
    Public Sub UpdatePermissionWithoutSecurityOrOnAFolderWithoutTargetsFails()
        ' The same change object is sent twice, first by jdoe, who is refused, then by admin after
        ' the targets are gone.
        Dim root As New TestRoot(Grants("admin", "1245", "jdoe", "24"))
        Dim change = New With {.RootID = root.RootID, .DirectoryPath = "", .ApplyAll = False,
            .SecPerm = New String() {"{jdoe}"}, .EditPerm = New String() {}, .AddPerm = New String() {}, .SharePerm = New String() {}, .ViewPerm = New String() {}}
        Dim status As HttpStatusCode

        Dim refused As JsonElement = New Browser("jdoe").Json("UpdatePermission", change, status)
        ' Refusal is 403 with RetVal 10002, and the stored permission-1 row must be left as it
        ' was.
        Assert.Equal((HttpStatusCode.Forbidden, 10002), (status, refused.GetProperty("RetVal").GetInt32()))
        Assert.Equal("{admin};", CStr(Db.Scalar("SELECT Target FROM tblFMDirectoriesPermission WHERE RootID = @p0 AND DirectoryPath = '' AND Permission = 1", root.RootID)))

        ' Deleting every permission row of the root leaves a folder without targets, so even
        ' admin, who passes the first check, now gets 10003.
        Db.Exec("DELETE FROM tblFMDirectoriesPermission WHERE RootID = @p0", root.RootID)
        Dim failed As JsonElement = New Browser("admin").Json("UpdatePermission", change, status)
        Assert.Equal((HttpStatusCode.Forbidden, 10003), (status, failed.GetProperty("RetVal").GetInt32()))
    End Sub

    <Fact>
    Public Sub UpdDirPermissionsGivesAndTakesViewInTheNewModel()
        ' Each folder gets its own DirID; rows in tblFMDirPermissions are keyed by DirID and by a
        ' login or group ID, told apart by IsLoginID.
        Dim root As New TestRoot(Grants("admin", "1245"))
        Dim subID As Integer = root.AddFolder("\Sub", Grants("admin", "1245"))
        Dim deepID As Integer = root.AddFolder("\Sub\Deep", Grants("admin", "1245"))
        ' \Sub_2 begins with the same letters as \Sub, so the zero count below shows that ApplyAll
        ' reached \Sub\Deep but not a folder whose path merely shares that prefix.
        Dim siblingID As Integer = root.AddFolder("\Sub_2", Grants("admin", "1245"))
        Dim jdoe As Integer = Db.LoginID("jdoe")
        Assert.DoesNotContain("Sub", NewModelFolders("jdoe", root.DirID("")))
        Dim admin As New Browser("admin")
        Dim status As HttpStatusCode

        ' One entry giving jdoe only View=1; ApplyAll True is meant to carry it down to \Sub\Deep
        ' as well.
        Dim d As JsonElement = admin.Json("UpdDirPermissions", New With {.DirID = subID, .ApplyAll = True, .DirPermissions = {
            New With {.FMGroupIDOrLoginID = jdoe, .IsLoginID = True, .Security = 0, .Edit = 0, .Add = 0, .View = 1, .Share = 0}}}, status)
        Assert.Equal((HttpStatusCode.OK, -1), (status, d.GetProperty("RetVal").GetInt32()))
        For Each dirID As Integer In {subID, deepID}
            ' View=1 alone is stored as Permission 4 on both \Sub and \Sub\Deep.
            Assert.Equal(4, CInt(Db.Scalar("SELECT Permission FROM tblFMDirPermissions WHERE DirID = @p0 AND FMGroupIDOrLoginID = @p1 AND IsLoginID = 1", dirID, jdoe)))
        Next
        Assert.Contains("Sub", NewModelFolders("jdoe", root.DirID("")))
        ' Deep is listed under Sub's DirID, so the new-model listing shows it to jdoe too.
        Assert.Contains("Deep", NewModelFolders("jdoe", subID))
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM tblFMDirPermissions WHERE DirID = @p0 AND FMGroupIDOrLoginID = @p1", siblingID, jdoe)))

        ' An empty DirPermissions array with ApplyAll False removes jdoe's row from \Sub itself;
        ' \Sub\Deep is not rechecked afterwards.
        admin.Json("UpdDirPermissions", New With {.DirID = subID, .ApplyAll = False, .DirPermissions = New Object() {}})
        Assert.Equal(0, CInt(Db.Scalar("SELECT COUNT(*) FROM tblFMDirPermissions WHERE DirID = @p0 AND FMGroupIDOrLoginID = @p1", subID, jdoe)))
        Assert.DoesNotContain("Sub", NewModelFolders("jdoe", root.DirID("")))
    End Sub

    <Fact>
    Public Sub GetLogAndGetLog2ReturnTheLogRowsWithThePersonsName()
        ' Uploads go through UploadHandlerTests.Upload, so the log rows come from the real upload
        ' path and not from direct inserts.
        Dim root As New TestRoot(Grants("jdoe", "34"))
        Dim jdoe As New Browser("jdoe")
        UploadHandlerTests.Upload(jdoe, root.DirID(""), "a.txt", "a")
        ' Waiting just over a second makes the two upload rows differ in time, so the newest-first
        ' order asserted for GetLog2 cannot come from a tie.
        Threading.Thread.Sleep(1100)
        UploadHandlerTests.Upload(jdoe, root.DirID(""), "b.txt", "b")
        ' The expected DisplayName is read from tblCtcPersons for jdoe's LoginID.
        Dim name As String = CStr(Db.Scalar("SELECT DisplayName FROM tblCtcPersons WHERE LoginID = @p0", Db.LoginID("jdoe")))

        ' With FN the reply holds only that file's rows: one row with action "U", joined here as
        ' Action|FileName|DisplayName|RootName.
        Dim fileLog As List(Of JsonElement) = Rows(jdoe.Json("GetLog", New With {.RootID = root.RootID, .DirPath = "", .FN = "a.txt"}))
        Assert.Equal({"U|a.txt|" & name & "|" & root.Name}, fileLog.Select(Function(r) String.Join("|", Str(r, "Action"), Str(r, "FileName"), Str(r, "DisplayName"), Str(r, "RootName"))))
        ' Without a file name GetLog2 returns every row of the folder, newest first: b.txt, then
        ' a.txt.
        Dim folderLog As List(Of JsonElement) = Rows(jdoe.Json("GetLog2", New With {.DirID = root.DirID(""), .DirPath = ""}))
        Assert.Equal({"b.txt", "a.txt"}, folderLog.Select(Function(r) Str(r, "FileName")))
        Assert.All(folderLog, Sub(r) Assert.Equal(name, Str(r, "DisplayName")))
    End Sub

    <Fact>
    Public Sub GetLogWithoutViewIsRefused()
        Dim root As New TestRoot(Grants("jdoe", "34"))
        UploadHandlerTests.Upload(New Browser("jdoe"), root.DirID(""), "a.txt", "a")
        Dim guest As New Browser("guest")
        Dim status As HttpStatusCode

        ' Both the folder form of GetLog and the file form of GetLog2 are refused for guest, who
        ' has no grant on the root, with the same 403 and RetVal 10002.
        Dim folder As JsonElement = guest.Json("GetLog", New With {.RootID = root.RootID, .DirPath = ""}, status)
        Assert.Equal((HttpStatusCode.Forbidden, 10002), (status, folder.GetProperty("RetVal").GetInt32()))
        Dim file As JsonElement = guest.Json("GetLog2", New With {.DirID = root.DirID(""), .DirPath = "", .FN = "a.txt"}, status)
        Assert.Equal((HttpStatusCode.Forbidden, 10002), (status, file.GetProperty("RetVal").GetInt32()))
    End Sub

    <Fact>
    Public Sub GetRootSizeGivesEachRootsSizeInTheUnitAsked()
        Dim root As New TestRoot(Grants("jdoe", "4"))
        root.AddFolder("\A", Grants("jdoe", "4"))
        ' 1,600,000 bytes in the root plus 1,000,000 in \A give a total of 2,600,000, so the
        ' root's size includes its subfolders.
        root.WriteFile("", "a.txt", New String("x"c, 1600000))
        root.WriteFile("\A", "b.txt", New String("y"c, 1000000))
        Dim jdoe As New Browser("jdoe")
        ' Each call returns every root's size; only this root's row is picked, and Single throws
        ' unless exactly one row has its name.
        Dim size = Function(unit As Object) As String
                       Dim d As JsonElement = If(unit Is Nothing, jdoe.Json("GetRootSize", New Object()), jdoe.Json("GetRootSize", New With {.Unit = unit}))
                       Return Rows(d).Where(Function(r) Str(r, "RootName") = root.Name).Select(Function(r) Str(r, "Size")).Single()
                   End Function

        ' Every root is summed: roots other tests left without their folder would make the call fail (below).
        For Each stale As String In Db.Rows("SELECT RootPath FROM tblFMRoots").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))
            ' Only roots under the test base folder are recreated; CreateDirectory does nothing
            ' for a folder that exists, and other roots are untouched.
            If stale.StartsWith(TestRoot.Base & "/") Then IO.Directory.CreateDirectory(stale)
        Next

        ' The 2,600,000 bytes read back as "3" for "MB", "0" for the lowercase "gb", and unscaled
        ' for "bytes" or when Unit is absent.
        Assert.Equal("3", size("MB"))
        Assert.Equal("0", size("gb"))
        Assert.Equal("2600000", size("bytes"))
        Assert.Equal("2600000", size(Nothing))

        ' A root whose folder was never created, with RootName equal to its path and made unique
        ' by a GUID; SCOPE_IDENTITY returns its RootID for the cleanup.
        Dim goneID As Integer = CInt(Db.Scalar("INSERT INTO tblFMRoots (RootName, RootPath, DispOrder) VALUES (@p0, @p0, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", TestRoot.Base & "/gone" & Guid.NewGuid().ToString("N")))
        Try
            Dim status As HttpStatusCode
            Dim offline As JsonElement = jdoe.Json("GetRootSize", New With {.Unit = "MB"}, status)
            ' One root without its folder makes the whole call fail with 403 and RetVal 10098,
            ' instead of skipping that root.
            Assert.Equal((HttpStatusCode.Forbidden, 10098), (status, offline.GetProperty("RetVal").GetInt32()))
        Finally
            ' Removed even when the assertion fails, since a leftover root without a folder would
            ' make every later GetRootSize call fail the same way.
            Db.Exec("DELETE FROM tblFMRoots WHERE RootID = @p0", goneID)
        End Try
    End Sub

    ''' <summary>
    ''' Six columns, person then role, joined by "|" with DBNull as "NULL", e.g. "Ann|NULL|Ann
    ''' x|NULL|NULL|Org x"; only the first joined row is used, and a person without a role throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function Profile(ByVal personID As Integer) As String
        Dim p As DataRow = Db.Rows("SELECT P.FirstName, P.MiddleName, P.DisplayName, R.City, R.Tel1, R.Organisation FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON R.PersonID = P.PersonID WHERE P.PersonID = @p0", personID).Rows(0)
        Return String.Join("|", p.ItemArray.Select(Function(v) If(IsDBNull(v), "NULL", CStr(v))))
    End Function

    <Fact>
    Public Sub UpdProfileChangesThePersonAndRoleRows()
        Dim tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        ' A fresh login with a random 8-character tag, so its names cannot collide with earlier
        ' runs.
        Dim loginID As Integer = CInt(Db.Scalar("INSERT INTO tblSecLogins (UserName, DispName) VALUES (@p0, @p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "p" & tag))
        ' PersonID is supplied explicitly as one more than the current maximum.
        Dim personID As Integer = CInt(Db.Scalar("SELECT MAX(PersonID) + 1 FROM tblCtcPersons"))
        Db.Exec("INSERT INTO tblCtcPersons (PersonID, LoginID, DisplayName, FirstName) VALUES (@p0, @p1, @p2, 'Old')", personID, loginID, "p" & tag)
        Dim roleID As Integer = CInt(Db.Scalar("INSERT INTO tblCtcRoles (PersonID, City) VALUES (@p0, 'Oldtown'); SELECT CAST(SCOPE_IDENTITY() AS int)", personID))
        Dim status As HttpStatusCode

        ' City is sent as "" while MiddleName and Tel1 are not sent at all; this person's
        ' MiddleName and Tel1 were never set.
        Dim d As JsonElement = New Browser("admin").Json("UpdProfile", New With {.RoleID = roleID, .FirstName = "Ann", .DisplayName = "Ann " & tag, .City = "", .Organisation = "Org " & tag}, status)
        Assert.Equal((HttpStatusCode.OK, -1), (status, d.GetProperty("RetVal").GetInt32()))
        ' City "Oldtown" became NULL, so an empty string clears a field.
        Assert.Equal("Ann|NULL|Ann " & tag & "|NULL|NULL|Org " & tag, Profile(personID))
        ' DisplayName is also copied to the login's DispName, and ModifiedBy records the admin's
        ' LoginID.
        Assert.Equal("Ann " & tag, CStr(Db.Scalar("SELECT DispName FROM tblSecLogins WHERE LoginID = @p0", loginID)))
        Assert.Equal(Db.LoginID("admin"), CInt(Db.Scalar("SELECT ModifiedBy FROM tblCtcRoles WHERE RoleID = @p0", roleID)))

        Dim jdoePerson As Integer = CInt(Db.Scalar("SELECT PersonID FROM tblCtcPersons WHERE LoginID = @p0", Db.LoginID("jdoe")))
        Dim jdoeRole As Integer = CInt(Db.Scalar("SELECT MIN(RoleID) FROM tblCtcRoles WHERE PersonID = @p0", jdoePerson))
        Dim before() As String = Profile(jdoePerson).Split("|"c)
        ' jdoe edits his own first role, sending only MiddleName and Tel1.
        Dim own As JsonElement = New Browser("jdoe").Json("UpdProfile", New With {.RoleID = jdoeRole, .MiddleName = "M" & tag, .Tel1 = "555 " & tag}, status)
        Assert.Equal((HttpStatusCode.OK, -1), (status, own.GetProperty("RetVal").GetInt32()))
        ' Fields left out of the request keep their earlier values, unlike City above, which ""
        ' cleared.
        Assert.Equal(String.Join("|", before(0), "M" & tag, before(2), before(3), "555 " & tag, before(5)), Profile(jdoePerson))
    End Sub

    <Fact>
    Public Sub UpdProfileOfAnotherPersonOrAMissingRoleIsRefused()
        Dim adminPerson As Integer = CInt(Db.Scalar("SELECT PersonID FROM tblCtcPersons WHERE LoginID = @p0", Db.LoginID("admin")))
        Dim adminRole As Integer = CInt(Db.Scalar("SELECT MIN(RoleID) FROM tblCtcRoles WHERE PersonID = @p0", adminPerson))
        Dim before As String = Profile(adminPerson)
        Dim status As HttpStatusCode

        ' jdoe changing admin's role is refused with RetVal 1, and admin's profile must be
        ' identical afterwards.
        Dim refused As JsonElement = New Browser("jdoe").Json("UpdProfile", New With {.RoleID = adminRole, .FirstName = "Mallory"}, status)
        Assert.Equal((HttpStatusCode.Forbidden, 1), (status, refused.GetProperty("RetVal").GetInt32()))
        Assert.Equal(before, Profile(adminPerson))

        ' RoleID 999999 is taken to be absent; the reply carries RetVal 10000 and the handler's
        ' message, matched here character for character.
        Dim missing As JsonElement = New Browser("admin").Json("UpdProfile", New With {.RoleID = 999999, .FirstName = "Nobody"}, status)
        Assert.Equal((HttpStatusCode.Forbidden, 10000), (status, missing.GetProperty("RetVal").GetInt32()))
        Assert.Contains("Error retriving records from tblCtcRoles.", missing.GetProperty("RetMsg").GetString())
    End Sub

End Class
