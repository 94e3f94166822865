Imports System.IO
Imports System.Web
''' <summary>
''' Module-level helpers behind the file manager pages. Root folders come from tblFMRoots, and paths
''' inside a root are stored relative to it with a leading backslash ('' for the root itself).
''' Permission checks read tblFMDirs joined to tblFMDirPermissions, while tblFMDirectoriesPermission
''' holds a per-path Target form that several writers also maintain. The folder operations check
''' disk state first, then permissions, then change the disk, and only then update the database.
''' Results come back as a Boolean plus a ByRef info or errType enum, with text mostly appended to
''' errMsg.
''' </summary>
Module modFMCore


    ''' <summary>
    ''' Read from appSettings when the module's fields are first initialised. A missing key leaves
    ''' the field Nothing, not an empty string.
    ''' </summary>
    Friend LogDir As String = System.Configuration.ConfigurationManager.AppSettings("LogPath")
    Friend sFileDir As String = System.Configuration.ConfigurationManager.AppSettings("FilePath")
    Friend FilePath As String = ""

    ''' <summary>
    ''' Per-sync cache of identity names already confirmed to exist in tblSecGroups or tblSecLogins.
    ''' UpdateFolderBC creates it just before the ACL walk and sets it back to Nothing afterwards,
    ''' so IsBCGroupOrUser can use it only inside that window. As a module field, it is one instance
    ''' shared by every request in the process.
    ''' </summary>
    Private HT_BCSecGroupsOrUsers As Hashtable

    ''' <summary>
    ''' Outcome of createFolder and createFolder2, handed back through their ByRef errType. Success
    ''' is set only after the sub-directory is created. Undefined also covers an exception thrown by
    ''' CreateSubdirectory.
    ''' </summary>
    Friend Enum createFolderError
        Undefined = 0
        Success = 1
        ParentDirDoesNotExist = 2
        DirExistsPhysically = 3
        NoPermissions = 4
        InvalidCharacters = 5
    End Enum
    ''' <summary>
    ''' Outcome of fileDelete and fileDelete2. The checks run in the order parent folder, file,
    ''' permission, so the first failing check decides the value.
    ''' </summary>
    Friend Enum deleteFileInfo
        Undefined = 0
        Success = 1
        ParentDirDoesNotExist = 2
        FileDoesNotExist = 3
        NotEnoughPermission = 4
    End Enum

    ''' <summary>
    ''' Outcome of the database-only folder deletes. folderDelete_Database, folderDelete_Database2
    ''' and DeleteDir_DB set only Success or Undefined. Undefined means the DELETE reported no
    ''' affected rows.
    ''' </summary>
    Friend Enum deleteFolderDBInfo
        Undefined = 0
        Success = 1
        FolderDoesNotExist = 2
        NotEnoughPermission = 3
    End Enum
    ''' <summary>
    ''' Outcome of folderDelete and folderDelete2. ErrorWhenUpdatingDatabase means the folder is
    ''' already gone from disk but the database step returned False, so disk and database disagree.
    ''' </summary>
    Friend Enum deleteFolderInfo
        Undefined = 0
        Success = 1
        FolderDoesNotExistInDatabase = 2
        FolderDoesNotExistPhysically = 3
        NotEnoughPermission = 4
        FolderIsNotEmpty = 5
        ErrorWhenUpdatingDatabase = 6
    End Enum

    ''' <summary>
    ''' Outcome of getDirectoryPermissions2. DirDoesNotExistInDatabase is reported whenever the
    ''' grant query returns no rows. That also happens for a folder that exists but grants nothing
    ''' to the current user.
    ''' </summary>
    Friend Enum getDirectoryPermissionInfo
        Undefined = 0
        Success = 1
        DirDoesNotExistInDatabase = 2
        DirExistsInDatabaseNoTargets = 3
    End Enum

    ''' <summary>
    ''' Outcome of HaveDirPermissions and haveDirectoryPermissions2. The four Have...Permission
    ''' values echo which permission number was asked for and found: 1 Sec, 2 Edit, 3 AddOnly,
    ''' FMPermissions.Read View. Any other number found gives DirExistsInDatabaseHavePermission.
    ''' Neither method sets Success or DirDoesNotExistPhysically.
    ''' </summary>
    Friend Enum haveDirectoryPermissionInfo
        Undefined = 0
        Success = 1
        DirDoesNotExistPhysically = 2
        DirDoesNotExistInDatabase = 3
        DirExistsInDatabaseHavePermission = 4
        DirExistsInDatabaseNoPermission = 5
        DirExistsInDatabaseHaveViewPermission = 6
        DirExistsInDatabaseHaveEditPermission = 7
        DirExistsInDatabaseHaveSecPermission = 8
        DirExistsInDatabaseHaveAddOnlyPermission = 9
    End Enum

    ''' <summary>
    ''' Outcome of insertFolderIntoDB and insertFolderIntoDB2. The two DirExistsInDatabase values
    ''' come from the count, 0 or 1, that the SQL batch returns when the new path already has rows.
    ''' </summary>
    Friend Enum insertFolderError
        Undefined = 0
        Success = 1
        DirDoesNotExistPhysically = 2
        DirExistsInDatabaseHavePermissionToView = 3
        DirExistsInDatabaseNoPermissionToView = 4
    End Enum

    ''' <summary>
    ''' Outcome of fileMove and fileMove2. InvalidCharacters is checked first, and that check
    ''' replaces errMsg instead of appending to it.
    ''' </summary>
    Friend Enum moveFileInfo
        Undefined = 0
        Success = 1
        SourceFileDoesNotExist = 2
        DestinationFileExists = 3
        DestinationDirDoesNotExist = 4
        NoPermissionToSourceFile = 5
        NoPermissionToDestinationDir = 6
        InvalidCharacters = 7
    End Enum

    ''' <summary>
    ''' Outcome of folderMove, folderMove2 and MoveDirFolder. ErrorWhenUpdatingDatabase is returned
    ''' after Directory.Move has already succeeded, so the folder sits at its new place on disk
    ''' while the database may not reflect it.
    ''' </summary>
    Friend Enum moveFolderInfo
        Undefined = 0
        Success = 1
        SourceFolderDoesNotExist = 2
        DestinationFolderExists = 3
        DestinationParentFolderDoesNotExist = 4
        NoPermissionToSourceFolder = 5
        NoPermissionToDestinationParentFolder = 6
        ErrorWhenUpdatingDatabase = 7
        InvalidCharacters = 8
    End Enum

    ''' <summary>
    ''' Outcome of folderExists. DirExistsPhysically is set as soon as the folder is found. The
    ''' permission-related values replace it only when checkForPermission is True.
    ''' </summary>
    Friend Enum folderExistsInfo
        Undefined = 0
        Success = 1
        DirExistsPhysically = 2
        DirExistsPhysicallyHavePermissionToView = 3
        DirExistsPhysicallyNoPermissionToView = 4
        DirExistsPhysicallyButNotInDatabase = 5
    End Enum

    ''' <summary>
    ''' Outcome of updateDirectoryPermissions. NoPermission and PermissionHashtableIncomplete both
    ''' equal 3, so they compare equal and a caller cannot tell them apart. The method assigns
    ''' NoPermission for a missing right, a Nothing hashtable and a missing key alike.
    ''' </summary>
    Friend Enum updateDirectoryPermissionInfo
        Undefined = 0
        Success = 1
        DirDoesNotExistInDatabase = 2
        NoPermission = 3
        PermissionHashtableIncomplete = 3
    End Enum

    ''' <summary>
    ''' Picks the root to open by default. It takes the first root whose root row ('' path) in
    ''' tblFMDirectoriesPermission has Permission 4 and, for non-admins, also matches the session's
    ''' recipient predicate. The CASE puts the root named by the defaultRootId cookie first, then
    ''' orders by DispOrder. Example: cookie 7, with roots 3 (DispOrder 1) and 7 (DispOrder 2) both
    ''' allowed, gives 7; if only 3 is allowed, it gives 3. No allowed root gives 0.
    ''' </summary>
    Friend Function getDefaultRootID() As Integer
        ' RecipientString is a SQL condition kept in session and spliced in after AND. IsFMAdmin
        ' rewrites 'Target ' in it to 'Description ', so it is written against the Target column.
        ' A missing cookie reaches NZInt as Nothing through the ?. operator instead of throwing.
        Dim s As String = HttpContext.Current.Session("RecipientString")
        Return NZInt(ExecSQLScalar("SELECT TOP 1 r.RootID FROM tblFMRoots r INNER JOIN tblFMDirectoriesPermission d ON (d.RootID=r.RootID AND d.DirectoryPath='' AND d.Permission=4 " _
            & IIf(IsFMAdmin(), "", " AND " & s) _
            & ") ORDER BY CASE WHEN r.RootID = " & NZInt(HttpContext.Current.Request.Cookies("defaultRootId")?.Value, 0) & " THEN 0 ELSE 1 END, DispOrder ASC", 240, False, ""), 0)

    End Function

    ''' <summary>
    ''' Returns the root's disk path with trailing backslashes removed, because callers append
    ''' relative paths that start with a backslash. Example: RootPath 'D:\Share\' plus '\Docs' gives
    ''' 'D:\Share\Docs'. An unknown RootID or an empty RootPath is logged and yields ''.
    ''' </summary>
    Friend Function GetRootDir(ByVal RootID As Integer) As String

        Dim s As String = NZStr(ExecSQLScalar("SELECT RootPath FROM tblFMRoots WHERE RootID=" & RootID.ToString, 240, False, ""), "")
        If Len(s) > 0 Then
            ' Only trailing backslashes are trimmed. A root stored as 'D:\' becomes 'D:', and
            ' appending '\A' gives 'D:\A'.
            s = s.TrimEnd("\")
        Else
            ModuleLog("Could not GetRootDir(" & RootID.ToString & ")", SeverityLvl.ErrorNotify, False, False)
            Return ""
        End If
        Return s

    End Function

    ''' <summary>
    ''' Returns the root name for display, with trailing backslashes trimmed and a colon added, so
    ''' 'Projects' becomes 'Projects:'. Unknown RootIDs are logged and give ''.
    ''' </summary>
    Friend Function GetRootCaption(ByVal RootID As Integer) As String

        Dim s As String = NZStr(ExecSQLScalar("SELECT RootName FROM tblFMRoots WHERE RootID=" & RootID.ToString, 240, False, ""), "")
        If Len(s) > 0 Then
            Return s.TrimEnd("\") & ":"
        Else
            ModuleLog("Could not GetRootCaption()", SeverityLvl.ErrorNotify, False, False)
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Looks a root up by its exact RootName, so the value must be passed without the colon
    ''' GetRootCaption appends. No match is logged and returns 0.
    ''' </summary>
    Friend Function GetRootID(ByVal RootCaption As String) As Integer

        Dim i As Integer = NZInt(ExecSQLScalar("SELECT RootID FROM tblFMRoots WHERE RootName=" & SQLQuotes(RootCaption, DBType.DBStringN), 240, False, ""), 0)
        If i = 0 Then
            ModuleLog("Could not GetRootID()", SeverityLvl.ErrorNotify, False, False)
        End If
        Return i

    End Function

    ''' <summary>
    ''' Returns the working temp folder without trailing backslashes. A non-empty overrideTemp wins
    ''' and is neither looked up nor cached. Otherwise the TempDir entry of tblFMLookUP is cached in
    ''' HttpRuntime.Cache under FMTempDir, shared by all sessions. It is re-read when the cache
    ''' entry is gone or ForceRelookup is True.
    ''' </summary>
    Friend Function GetTempDir(Optional ByVal overrideTemp As String = "", Optional ByVal ForceRelookup As Boolean = False) As String

        Dim s As String
        If overrideTemp = "" Then
            ' Or evaluates both operands. A cached value is ignored whenever ForceRelookup is
            ' True, and the lookup below then refreshes the entry.
            If IsNothing(HttpRuntime.Cache("FMTempDir")) Or ForceRelookup = True Then
                s = NZStr(ExecSQLScalar("SELECT Description FROM tblFMLookUP WHERE LookupCat='AppSettings' AND LookupKey='TempDir'", 240, False, ""), "")
            Else
                s = HttpRuntime.Cache("FMTempDir")
            End If
        Else
            s = overrideTemp.TrimEnd("\")
        End If
        If Len(s) > 0 Then
            s = s.TrimEnd("\")
            ' Only looked-up values are cached, so an override never replaces the shared setting.
            ' An empty result skips caching and is logged, so the next call queries again.
            If overrideTemp = "" Then HttpRuntime.Cache("FMTempDir") = s
        Else
            ModuleLog("Could not GetTempDir()", SeverityLvl.ErrorNotify, False, False)
            Return ""
        End If
        Return s

    End Function

    ''' <summary>
    ''' Returns the last segment of a backslash path. '\A\B\' is trimmed to '\A\B', InStrRev finds
    ''' the last backslash at 3, and Right takes 5 - 3 = 2 characters, giving 'B'. A path with no
    ''' backslash is returned whole, and '' returns ''.
    ''' </summary>
    Friend Function getRightMostDirFromPath(ByVal path As String) As String

        If path = "" Then Return ""
        path = path.TrimEnd("\")
        Return Microsoft.VisualBasic.Right(path, Len(path) - InStrRev(path, "\"))

    End Function

    ''' <summary>
    ''' Returns the parent of a backslash path, in the same leading-backslash form. '\A\B' has its
    ''' last backslash at 3, keeps 2 characters and gives '\A'. '\A' keeps 0 characters and gives ''
    ''' (the root). The path must still contain a backslash after trimming; with none, Left receives
    ''' -1 and raises an ArgumentException.
    ''' </summary>
    Friend Function getParentDirFromPath(ByVal path As String) As String

        If path = "" Then Return ""
        ' A lone backslash is handled before trimming, because trimming would leave '' and the
        ' Left call below would then get a length of -1.
        If path = "\" Then Return "\"
        path = path.TrimEnd("\")
        Return Microsoft.VisualBasic.Left(path, InStrRev(path, "\") - 1)

    End Function

    Friend Function addSlashes(ByVal path As String) As String
        If path = "" Then Return ""
        ' Escapes with backslashes for embedding in a quoted script string. Backslashes are
        ' doubled first, so the escapes added for quotes are not doubled again: a\b'c becomes
        ' a\\b\'c.
        Return path.Replace("\", "\\").Replace("'", "\'").Replace(Microsoft.VisualBasic.Chr(34), "\" & Microsoft.VisualBasic.Chr(34))
    End Function

    Friend Function getWellFormedDirectoryPath(ByVal path As String) As String

        If path = "" Then Return ""
        If path = "\" Then Return "\"
        ' Returns the stored form of relative paths: one leading backslash and no trailing ones.
        ' 'A\B\' and '\\A\B' both become '\A\B'. A string made only of backslashes trims to '' and
        ' still gives '\'.
        Return "\" & path.Trim("\")

    End Function

    ''' <summary>
    ''' Concatenates root, path and file without normalising path, so path should already be in the
    ''' '\A\B' form. Example: a RootID for 'D:\S', path '\A' and file 'x.txt' give 'D:\S\A\x.txt'.
    ''' Only the backslashes around the file name are trimmed.
    ''' </summary>
    Friend Function getWellFormedAbsFilePath(ByVal RootID As Integer, ByVal path As String, ByVal file As String) As String

        Return GetRootDir(RootID) & path & "\" & file.Trim("\")

    End Function

    ''' <summary>
    ''' Uses the same cache-then-lookup pattern as GetTempDir, with the FMIndexerID key and the
    ''' LinkedServerID setting. An empty setting is logged and not cached, so every call queries
    ''' until the setting is defined.
    ''' </summary>
    Friend Function GetIndexerID(Optional ByVal ForceRelookup As Boolean = False) As String
        If IsNothing(HttpRuntime.Cache("FMIndexerID")) Or ForceRelookup = True Then
            Dim s As String = NZStr(ExecSQLScalar("SELECT Description FROM tblFMLookUP WHERE LookupCat='AppSettings' AND LookupKey='LinkedServerID'", 240, False, ""), "")
            If Len(s) = 0 Then
                ModuleLog("Indexer ID for file manager is not defined in tblFMLookUP", SeverityLvl.ErrorNotify, False, False)
                Return ""
            Else
                HttpRuntime.Cache("FMIndexerID") = s
                Return s
            End If
        Else
            Return NZStr(HttpRuntime.Cache("FMIndexerID"), "")
        End If

    End Function

    ''' <summary>
    ''' Fills a drop-down with the roots the user may open. It uses the same Permission 4 root-row
    ''' filter as getDefaultRootID but plain DispOrder ordering. When the query returns no rows
    ''' nothing is bound, so the list keeps whatever items it had. Any runtime error jumps to L0 and
    ''' is only logged.
    ''' </summary>
    Friend Sub populateRootList(ByRef listRoots As System.Web.UI.WebControls.DropDownList)
        On Error GoTo L0
        Dim dt As New DataTable
        Dim s As String = HttpContext.Current.Session("RecipientString")
        Dim SqlPopRootList As String = "SELECT r.RootID, r.RootName FROM tblFMRoots r INNER JOIN tblFMDirectoriesPermission d ON (d.RootID=r.RootID AND d.DirectoryPath='' AND d.Permission=4 " & IIf(IsFMAdmin(), "", " AND " & s) & ") ORDER BY DispOrder ASC"
        If ExecSQLDR(SqlPopRootList, dt, 240, False, "") > 0 Then
            listRoots.DataSource = dt
            listRoots.DataValueField = "RootID"
            listRoots.DataTextField = "RootName"
            listRoots.DataBind()
        End If
        Exit Sub
L0:
        ModuleLog("modFMCore populateRootList() Err: " & Err.Number & Err.Description, SeverityLvl.ErrorNotify, False, False)
    End Sub

    ''' <summary>
    ''' URL-encodes first and then applies encodeForLink, so the value can sit inside a quoted
    ''' script link. Because of this order, the link escaping acts on the already encoded text.
    ''' </summary>
    Friend Function encodeForUrl(ByVal s As String) As String

        Return encodeForLink(System.Web.HttpUtility.UrlEncode(s))

    End Function

    ''' <summary>
    ''' Makes a string fit inside a quoted script link. Backslashes are doubled and quotes become
    ''' %27 and %22, so O'Neil\x becomes O%27Neil\\x.
    ''' </summary>
    Friend Function encodeForLink(ByVal s As String) As String

        Return s.Replace("\", "\\").Replace("'", "%27").Replace(Chr(34), "%22")

    End Function

    ''' <summary>
    ''' Answers from the session once the value is known. The first call counts Admin entries in
    ''' tblFMLookup that match the user's recipient predicate. False is stored too, so the query
    ''' runs once per session, and a later change to the Admin entry is not seen while the session
    ''' keeps its value.
    ''' </summary>
    Friend Function IsFMAdmin() As Boolean

        'Determines if current user is a file manager administrator by looking up tblFMLookup
        If HttpContext.Current.Session("IsFMAdmin") Is Nothing Then
            Dim bAdmin As Boolean
            ' The recipient predicate is reused against tblFMLookup by swapping the column name,
            ' because that table keeps the admin target in Description. The swap relies on the
            ' fragment writing 'Target' followed by a space.
            Dim s As String = "SELECT COUNT(LookupKey) AS AdminCnt FROM tblFMLookup WHERE LookupCat=N'AppSettings' AND LookupKey=N'Admin' AND " _
                & Replace(HttpContext.Current.Session("RecipientString"), "Target ", "Description ")
            If NZInt(ExecSQLScalar(s, 240, False, ""), 0) > 0 Then bAdmin = True
            HttpContext.Current.Session("IsFMAdmin") = bAdmin
            Return bAdmin
        Else
            Return CBool(HttpContext.Current.Session("IsFMAdmin"))
        End If

    End Function

    ''' <summary>
    ''' Writes one row to tblFMAccessLog for the current login. Action codes used in this module are
    ''' D (download), MD (folder move), MF (file move), XD (folder delete) and XF (file delete).
    ''' Folder actions pass '' as FileName.
    ''' </summary>
    Friend Sub LogAction(ByVal RootID As Integer, _
                         ByVal DirectoryPath As String, _
                         ByVal FileName As String, _
                         ByVal Action As String, _
                         ByVal Details As String)

        ExecSQLNonQuery("INSERT INTO tblFMAccessLog (LoginID, DirPath, FileName, RootID, Action, Details) VALUES (" _
            & GetCurrentLoginID() & ", " _
            & SQLQuotes(DirectoryPath, DBType.DBStringN) & ", " _
            & SQLQuotes(FileName, DBType.DBStringN) & ", " _
            & RootID & ", " _
            & SQLQuotes(Action, DBType.DBStringN) & ", " _
            & SQLQuotes(Details, DBType.DBStringN) & ")", 240, False, "")

    End Sub

    ''' <summary>
    ''' Checks tblFMDirectoriesPermission. The scalar is the Permission of the first row for the
    ''' path, and the result is False only when that scalar compares equal to 0.
    ''' </summary>
    Friend Function directoryExistsInDatabase(ByVal RootID As Integer, ByVal DirectoryPath As String) As Boolean

        If ExecSQLScalar("SELECT TOP 1 Permission FROM tblFMDirectoriesPermission WHERE RootID=" _
            & RootID & " AND DirectoryPath=" _
            & SQLQuotes(DirectoryPath, DBType.DBStringN), 240, False, "") = 0 Then

            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Runs the same test against tblFMDirs, where the scalar is the first column of the matching
    ''' row. insertFolderIntoDB relies on it to decide whether a tblFMDirs record still has to be
    ''' created.
    ''' </summary>
    Friend Function directoryExistsInDatabase2(ByVal RootID As Integer, ByVal DirectoryPath As String) As Boolean

        If ExecSQLScalar("SELECT TOP 1 * FROM tblFMDirs WHERE RootID = " _
            & RootID & " AND DirectoryPath = " & SQLQuotes(DirectoryPath, DBType.DBStringN), 240, False, "") = 0 Then

            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Admins get all five keys set to Y without any query. For others, all five start at N and
    ''' each permission number returned by the grant query flips its key to Y. A number outside 1 to
    ''' 5 would be added as a new key.
    ''' </summary>
    Friend Function getDirectoryPermissions2(ByVal RootID As Integer, ByVal DirectoryPath As String, ByRef Permissions As Hashtable, Optional ByRef info As getDirectoryPermissionInfo = getDirectoryPermissionInfo.Undefined, Optional ByRef ErrMsg As String = "") As Boolean

        'Returns True and populates Hashtable Permissions with key=Permission value=Y/N if read permission successfully
        'Otherwise returns False (folder does not exist in database)

        Permissions = New Hashtable
        ' The admin shortcut returns before the path is normalised or the database is queried.
        ' Admins therefore get Success even for a path not in tblFMDirs.
        If IsFMAdmin() Then
            'Admins can have full permissions on all folders
            Permissions.Add("1", "Y")
            Permissions.Add("2", "Y")
            Permissions.Add("3", "Y")
            Permissions.Add("4", "Y")
            Permissions.Add("5", "Y")
            info = getDirectoryPermissionInfo.Success
            Return True
        Else
            Permissions.Add("1", "N")
            Permissions.Add("2", "N")
            Permissions.Add("3", "N")
            Permissions.Add("4", "N")
            Permissions.Add("5", "N")
        End If

        'Clean up directory path entered to ensure it uses the correct format
        If Not String.IsNullOrEmpty(DirectoryPath) Then
            ' Strips every trailing backslash, then adds a leading one, so 'A\B\\' becomes '\A\B',
            ' the stored DirectoryPath form. An input made only of backslashes becomes '' and is
            ' matched as the root row.
            Do While Microsoft.VisualBasic.Right(DirectoryPath, 1) = "\"
                DirectoryPath = Microsoft.VisualBasic.Mid(DirectoryPath, 1, Microsoft.VisualBasic.Len(DirectoryPath) - 1)
            Loop
            If Len(DirectoryPath) > 0 Then
                If Microsoft.VisualBasic.Left(DirectoryPath, 1) <> "\" Then DirectoryPath = "\" & DirectoryPath
            End If
        End If

        'Get permissions, does not consider sub-folder permissions, as this function is to get the list of explicit permissions on a given directory
        Dim SqlGetDirectoryPermissions As String = "SELECT DISTINCT DP.Permission FROM tblFMDirPermissions DP INNER JOIN tblFMDirs D ON D.DirID=DP.DirID WHERE D.RootID = " & RootID _
            & " AND D.DirectoryPath = " & SQLQuotes(DirectoryPath, DBType.DBStringN) _
            & " AND ((DP.FMGroupIDOrLoginID = " & GetCurrentLoginID() & " AND DP.IsLoginID = 1) OR (DP.FMGroupIDOrLoginID IN (SELECT FMGroupID FROM tblFMGroupPersons WHERE LoginID = " & GetCurrentLoginID() & ") AND DP.IsLoginID <> 1) OR (DP.FMGroupIDOrLoginID = -1 AND DP.IsLoginID = 0))"
        ' The WHERE clause accepts three kinds of grant row. One is for this login (IsLoginID =
        ' 1), one for any group the login belongs to in tblFMGroupPersons (IsLoginID <> 1), and
        ' one for everyone (FMGroupIDOrLoginID = -1 with IsLoginID = 0).
        Dim dt As DataTable = Nothing
        ' Zero rows is treated as a missing folder. A folder that exists but has no grant to this
        ' user, their groups or everyone also returns zero rows, so both cases return False with
        ' DirDoesNotExistInDatabase and log the query.
        If ExecSQLDR(SqlGetDirectoryPermissions, dt, 240, False, "") > 0 Then
            For Each dr As DataRow In dt.Rows
                ' Keys are the permission numbers as text, matching the '1' to '5' keys set above.
                ' A returned 1 therefore overwrites key '1' instead of adding a new key.
                Permissions.Item(NZStr(dr("Permission"), "")) = "Y"
            Next
            info = getDirectoryPermissionInfo.Success
            Return True
        Else
            ModuleLog("getDirectoryPermissions2 SQL:" & SqlGetDirectoryPermissions, SeverityLvl.ErrorNotify, False, False)
            info = getDirectoryPermissionInfo.DirDoesNotExistInDatabase
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns '' for admins, so admin checks count grant rows of any principal. The returned text
    ''' starts with ' AND' and is appended to a WHERE clause that uses the FMDP alias.
    ''' </summary>
    Private Function currentUserDirPermissionFilter() As String
        'Restricts tblFMDirPermissions rows (aliased FMDP) to grants for the current user, their groups or everyone
        If IsFMAdmin() Then Return ""
        Return " AND ((FMDP.FMGroupIDOrLoginID = " & GetCurrentLoginID() & " AND FMDP.IsLoginID = 1) OR (FMDP.FMGroupIDOrLoginID IN (SELECT FMGroupID FROM tblFMGroupPersons WHERE LoginID = " & GetCurrentLoginID() & ") AND FMDP.IsLoginID <> 1) OR (FMDP.FMGroupIDOrLoginID = -1 AND FMDP.IsLoginID = 0))"
    End Function

    ''' <summary>
    ''' Tests a permission by DirID. The batch returns '-1' when the folder has no tblFMDirs row.
    ''' Otherwise it returns a COUNT(DISTINCT Permission) filtered to the single requested number,
    ''' so only '0' or '1' can come back. Because the admin filter is '', an admin passes only if
    ''' the folder has at least one grant row of that number, for anyone.
    ''' </summary>
    Friend Function HaveDirPermissions(ByVal RootID As Integer, ByVal DirID As Integer, Optional ByVal Permission As Integer = FMPermissions.Read, Optional ByRef info As haveDirectoryPermissionInfo = haveDirectoryPermissionInfo.Undefined, Optional ByRef ErrMsg As String = "") As Boolean
        ' SQLQuotes with DBNumeric formats the DirID. The same folder condition appears in both
        ' the EXISTS test and the counting query.
        Dim sSQL As String = "IF EXISTS (SELECT DirectoryPath FROM tblFMDirs WHERE RootID = " _
            & RootID & " AND DirID = " & SQLQuotes(DirID, DBType.DBNumeric) _
            & ") BEGIN SELECT COUNT(DISTINCT Permission) FROM tblFMDirs FMD INNER JOIN tblFMDirPermissions FMDP ON FMD.DirID = FMDP.DirID WHERE Permission = " _
            & Permission & " AND RootID = " & RootID & " AND FMD.DirID = " & SQLQuotes(DirID, DBType.DBNumeric) & currentUserDirPermissionFilter() & "; END ELSE BEGIN SELECT '-1' END"
        ' The scalar is compared as text. A result that is neither '-1', '0' nor '1', such as '',
        ' leaves info Undefined, appends a message and returns False.
        Dim sTest As String = NZStr(ExecSQLScalar(sSQL, 240, False, ""), "")
        If sTest = "-1" Then 'Directory does not exist
            info = HaveDirectoryPermissionInfo.DirDoesNotExistInDatabase
            Return False
        ElseIf sTest = "0" Then 'Directory exists but user does not have permission
            info = HaveDirectoryPermissionInfo.DirExistsInDatabaseNoPermission
            Return False
        ElseIf sTest = "1" Then 'Directory exists
            ' Maps the requested number, not anything read from the database, to the detail value.
            ' Numbers not listed fall to DirExistsInDatabaseHavePermission.
            Select Case Permission
                Case 1
                    info = HaveDirectoryPermissionInfo.DirExistsInDatabaseHaveSecPermission
                Case 2
                    info = HaveDirectoryPermissionInfo.DirExistsInDatabaseHaveEditPermission
                Case 3
                    info = HaveDirectoryPermissionInfo.DirExistsInDatabaseHaveAddOnlyPermission
                Case FMPermissions.Read
                    info = HaveDirectoryPermissionInfo.DirExistsInDatabaseHaveViewPermission
                Case Else
                    info = HaveDirectoryPermissionInfo.DirExistsInDatabaseHavePermission
            End Select
            Return True
        Else
            ErrMsg = ErrMsg & "Unknown error, cannot get folder permission."
            info = haveDirectoryPermissionInfo.Undefined
        End If

        Return False
    End Function

    ''' <summary>
    ''' Path-based twin of HaveDirPermissions, with the same '-1', '0', '1' contract. The path is
    ''' matched exactly against tblFMDirs.DirectoryPath, without the trimming
    ''' getDirectoryPermissions2 does, so '\A\' does not match '\A'.
    ''' </summary>
    Friend Function haveDirectoryPermissions2(ByVal RootID As Integer, ByVal DirectoryPath As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByVal Permission As Integer = FMPermissions.Read, Optional ByRef info As haveDirectoryPermissionInfo = haveDirectoryPermissionInfo.Undefined, Optional ByRef ErrMsg As String = "") As Boolean

        Dim sDirectoryPathRelative As String
        If isRelativeToRootDir Then
            sDirectoryPathRelative = DirectoryPath
        Else
            ' Removes every occurrence of the root path, not only a leading one. Root 'D:\S' and
            ' 'D:\S\A' give '\A'.
            sDirectoryPathRelative = DirectoryPath.Replace(GetRootDir(RootID), "")
        End If

        Dim sSQL As String = "IF EXISTS (SELECT DirectoryPath FROM tblFMDirs WHERE RootID = " _
            & RootID & " AND DirectoryPath = " & SQLQuotes(sDirectoryPathRelative, DBType.DBStringN) _
            & ") BEGIN SELECT COUNT(DISTINCT Permission) FROM tblFMDirs FMD INNER JOIN tblFMDirPermissions FMDP ON FMD.DirID = FMDP.DirID WHERE Permission = " _
            & Permission & " AND RootID = " & RootID & " AND DirectoryPath = " & SQLQuotes(sDirectoryPathRelative, DBType.DBStringN) & currentUserDirPermissionFilter() & "; END ELSE BEGIN SELECT '-1' END"
        Dim sTest As String = NZStr(ExecSQLScalar(sSQL, 240, False, ""), "")
        If sTest = "-1" Then 'Directory does not exist
            info = HaveDirectoryPermissionInfo.DirDoesNotExistInDatabase
            Return False
        ElseIf sTest = "0" Then 'Directory exists but user does not have permission
            info = HaveDirectoryPermissionInfo.DirExistsInDatabaseNoPermission
            Return False
        ElseIf sTest = "1" Then 'Directory exists
            Select Case Permission
                Case 1
                    info = HaveDirectoryPermissionInfo.DirExistsInDatabaseHaveSecPermission
                Case 2
                    info = HaveDirectoryPermissionInfo.DirExistsInDatabaseHaveEditPermission
                Case 3
                    info = HaveDirectoryPermissionInfo.DirExistsInDatabaseHaveAddOnlyPermission
                Case FMPermissions.Read
                    info = HaveDirectoryPermissionInfo.DirExistsInDatabaseHaveViewPermission
                Case Else
                    info = HaveDirectoryPermissionInfo.DirExistsInDatabaseHavePermission
            End Select
            Return True
        Else
            ErrMsg = ErrMsg & "Unknown error, cannot get folder permission."
            info = haveDirectoryPermissionInfo.Undefined
        End If
        Return False
    End Function

    ''' <summary>
    ''' Writes Targets for permissions 1 to 5 into tblFMDirectoriesPermission for one folder, or
    ''' with UpdateSubFolders also for every path below it. Authorisation is checked in tblFMDirs,
    ''' where the user needs permission 1 on the folder. All five keys must be present; a Nothing
    ''' table or a missing key returns NoPermission before anything is written.
    ''' </summary>
    Friend Function updateDirectoryPermissions(ByVal RootID As Integer, ByVal DirectoryPath As String, ByVal isRelativeToRootDir As Boolean, ByVal Permissions As Hashtable, Optional ByRef info As updateDirectoryPermissionInfo = updateDirectoryPermissionInfo.Undefined, Optional ByRef ErrMsg As String = "", Optional UpdateSubFolders As Boolean = False) As Boolean

        Dim sDirectoryPath As String
        If isRelativeToRootDir Then
            sDirectoryPath = DirectoryPath
        Else
            sDirectoryPath = DirectoryPath.Replace(GetRootDir(RootID), "")
        End If
        ' Permission 1 is checked in tblFMDirs, while the update targets
        ' tblFMDirectoriesPermission. A successful run therefore needs the folder in both tables.
        If Not haveDirectoryPermissions2(RootID, sDirectoryPath, True, 1) Then
            info = updateDirectoryPermissionInfo.NoPermission
            Return False
        End If

        If IsNothing(Permissions) Then
            info = updateDirectoryPermissionInfo.NoPermission
            Return False
        End If
        ' This check runs before any SQL is built, so an incomplete hashtable never produces a
        ' partial update.
        For Each s As String In "1,2,3,4,5".Split(",")
            If Permissions.ContainsKey(s) = False Then
                info = updateDirectoryPermissionInfo.NoPermission
                Return False
            End If
        Next

        Dim sUpdatePermSql As String = ""
        For Each s As String In "1,2,3,4,5".Split(",")
            If UpdateSubFolders Then
                ' The LIKE pattern adds '\%', so only true descendants are included. For '\A' it
                ' matches '\A\B' and '\A\B\C' but not the sibling '\AB'.
                sUpdatePermSql = sUpdatePermSql _
                    & "UPDATE tblFMDirectoriesPermission SET Target=" _
                    & SQLQuotes(NZStr(Permissions.Item(s), ""), DBType.DBStringN) _
                    & " WHERE Permission=" & s _
                    & " AND RootID=" & RootID _
                    & " AND (DirectoryPath=" & SQLQuotes(sDirectoryPath, DBType.DBStringN) _
                    & " OR DirectoryPath LIKE " & SQLQuotes(sDirectoryPath & "\%", DBType.DBStringN) _
                    & "); "
            Else
                sUpdatePermSql = sUpdatePermSql _
                    & "UPDATE tblFMDirectoriesPermission SET Target=" _
                    & SQLQuotes(NZStr(Permissions.Item(s), ""), DBType.DBStringN) _
                    & " WHERE Permission=" & s _
                    & " AND RootID=" & RootID _
                    & " AND DirectoryPath=" & SQLQuotes(sDirectoryPath, DBType.DBStringN) _
                    & "; "
            End If
        Next s

        ModuleLog("Query " & sUpdatePermSql, SeverityLvl.DebugInfo, False, False)
        ' All statements go as one batch. Success requires ExecSQLNonQuery to return more than 0,
        ' so a folder with no rows in tblFMDirectoriesPermission ends as Undefined and is logged.
        If ExecSQLNonQuery(sUpdatePermSql, 240, False, "") > 0 Then
            info = updateDirectoryPermissionInfo.Success
            Return True
        Else
            info = updateDirectoryPermissionInfo.Undefined
            ModuleLog("Error updating permissions for folder '" & sDirectoryPath & "'. Sql statement was : '" & sUpdatePermSql & "'", SeverityLvl.ErrorNotify, False, False)
        End If

        Return False

    End Function

    ''' <summary>
    ''' A file takes the permission of its directory. Only DirectoryPath, taken as relative to the
    ''' root, is checked in tblFMDirs. On refusal, a fixed message is appended to ErrMsg after
    ''' anything the check added.
    ''' </summary>
    Friend Function CanAccessFile(ByVal RootID As Integer,
                                  ByVal DirectoryPath As String,
                                  ByVal FileName As String,
                                  Optional ByVal Permission As Integer = FMPermissions.Read,
                                  Optional ByRef ErrMsg As String = "") As Boolean

        'Just an alias
        If haveDirectoryPermissions2(RootID, DirectoryPath, , Permission, , ErrMsg) Then
            Return True
        Else
            ErrMsg = ErrMsg & "You do not have enough permission to access the directory this file is in."
            Return False
        End If

    End Function

    ''' <summary>
    ''' Builds diagnostic text naming the Windows account the process runs as. From SQL Server it
    ''' adds SYSTEM_USER, CURRENT_USER and ORIGINAL_LOGIN(). A connection or query failure is
    ''' written into the text instead of being thrown, and the connection is closed in Finally
    ''' either way.
    ''' </summary>
    Friend Function GetCurrentUserIdentityDetails() As String

        Dim s As String = "I am:" & vbCrLf & "   (Windows) " & Environment.UserDomainName & "\" & Environment.UserName
        ' The SQL identity is read over ConnStr, on a new connection opened just for this query.
        Dim sSQL As String = "SELECT 'SYSTEM_USER: ' + SYSTEM_USER + ', CURRENT_USER: ' + CURRENT_USER + ', ORIGINAL_LOGIN: ' + ORIGINAL_LOGIN()"
        Dim dbc As SqlClient.SqlConnection = Nothing
        Dim dbs As SqlClient.SqlCommand = Nothing
        Try
            dbc = New SqlClient.SqlConnection(ConnStr)
            dbs = New SqlClient.SqlCommand(sSQL, dbc)
            dbc.Open()
            s = s & vbCrLf & "   (SQL Server) " & NZStr(dbs.ExecuteScalar, "")
        Catch ex As Exception
            s = s & vbCrLf & "   (SQL Server) ErNo/Msg: " & Err.Number & "/" & Err.Description
        Finally
            If Not dbc Is Nothing Then dbc.Close()
            dbs = Nothing
            dbc = Nothing
        End Try
        Return s

    End Function

    ''' <summary>
    ''' Rounds up to whole kilobytes. Above 10,240 KB the value is shown in MB, rounded to one
    ''' decimal but printed with '#,###', which drops the decimal. Example: 20,000,000 bytes is
    ''' 19,532 KB, or 19.1 MB, shown as '19 MB'. Sizes of 2 TiB and above overflow the Integer
    ''' conversion.
    ''' </summary>
    Friend Function formatFileSize(ByVal b As System.Int64) As String

        If IsNothing(b) Or b = 0 Then Return "0 KB"
        ' b / 1024 is floating-point division, and Ceiling rounds any partial kilobyte up, so 1
        ' byte gives 1 KB and 1,025 bytes give 2 KB.
        Dim i As Integer = CInt(Math.Round(Math.Ceiling(b / 1024), 0))
        If i > (10 * 1024) Then
            Dim dc As Decimal = Math.Round(i / 1024, 1)
            Return Format(dc, "#,###") & " MB"
        Else
            Return Format(i, "#,###") & " KB"
        End If

    End Function

    ''' <summary>
    ''' The short form is day-first, with a 24-hour clock followed by the AM/PM designator; the long
    ''' form spells out weekday and month. Names, designators and the '/' separator come from the
    ''' current thread culture.
    ''' </summary>
    Friend Function formatFileModifiedDate(ByVal d As Date, Optional ByVal longFormat As Boolean = False) As String
        If IsNothing(d) Then Return ""
        If longFormat Then
            Return d.ToString("dddd, MMMM dd, yyyy, HH:mm:ss tt")
        Else
            Return d.ToString("dd/MM/yyyy HH:mmtt")
        End If
    End Function

    ''' <summary>
    ''' Builds two lookups from tblFMLookup rows of category FileType, whose Description holds
    ''' 'description|icon'. Both tables are cached in HttpRuntime.Cache and rebuilt only when
    ''' FMFileTypes is missing. Rows without a '|' are skipped, and a repeated LookupKey makes
    ''' Hashtable.Add throw.
    ''' </summary>
    Friend Sub initFileTypesLookup()

        If IsNothing(HttpRuntime.Cache("FMFileTypes")) Then
            Dim htFileTypes As New Hashtable
            Dim htFileIcons As New Hashtable
            Dim dt As DataTable = Nothing
            Dim sSQL As String = "SELECT LookupKey, Description FROM tblFMLookup WHERE LookupCat='FileType'"
            If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
                For Each dr As DataRow In dt.Rows
                    ' A valid row splits on '|' into at least two parts. Any text after a second
                    ' '|' is ignored.
                    Dim ar() As String = (NZStr(dr("Description"), "")).Split("|")
                    If ar.Length > 1 Then
                        htFileTypes.Add(NZStr(dr("LookupKey"), ""), ar(0))
                        htFileIcons.Add(NZStr(dr("LookupKey"), ""), ar(1))
                    End If
                Next
            End If
            dt.Dispose()
            dt = Nothing
            HttpRuntime.Cache("FMFileTypes") = htFileTypes
            HttpRuntime.Cache("FMFileIcons") = htFileIcons
        End If

    End Sub

    ''' <summary>
    ''' Lookups use the lower-cased extension, and Hashtable keys are case-sensitive, so LookupKey
    ''' values must be stored in lower case. An unknown extension gives the extension as passed plus
    ''' ' file', so 'xyz' gives 'xyz file'.
    ''' </summary>
    Friend Function getFriendlyFileTypeDesc(ByVal ext As String) As String

        initFileTypesLookup()
        Dim htFileTypes As Hashtable = CType(HttpRuntime.Cache("FMFileTypes"), Hashtable)
        If htFileTypes.ContainsKey(ext.ToLower) Then
            Return NZStr(htFileTypes(ext.ToLower), "")
        Else
            Return ext & " file"
        End If

    End Function

    ''' <summary>
    ''' Unknown extensions use the icon stored under the key 'default'. With getFullUrl, the file
    ''' name is prefixed with the session's SkinPath and '/Images/iFM/icons/'.
    ''' </summary>
    Friend Function getFileIcon(ByVal ext As String, Optional ByVal getFullUrl As Boolean = False) As String
        initFileTypesLookup()
        Dim htFileIcons As Hashtable = CType(HttpRuntime.Cache("FMFileIcons"), Hashtable)
        Dim s As String
        If htFileIcons.ContainsKey(ext.ToLower) Then
            s = NZStr(htFileIcons(ext.ToLower), "")
        Else
            s = NZStr(htFileIcons("default"), "")
        End If
        If getFullUrl Then
            Return NZStr(HttpContext.Current.Session("SkinPath"), "") & "/Images/iFM/icons/" & s
        Else
            Return s
        End If
    End Function

    ''' <summary>
    ''' Checks Read permission on the file's directory, logs a D action when LogDownload is set,
    ''' then streams the file from the root-based full path. The log entry is written before
    ''' streaming, so a failed transfer still appears as a download.
    ''' </summary>
    Friend Function zzzDownloadFile(ByVal RootID As Integer, ByVal DirectoryPath As String, ByVal FileName As String, Optional ByVal mbView As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean

        If CanAccessFile(RootID, DirectoryPath, FileName, FMPermissions.Read, ErrMsg) Then
            If LogDownload Then LogAction(RootID, DirectoryPath, FileName, "D", "")

            If zzzDownloadFile_Internal(GetRootDir(RootID) & DirectoryPath, FileName, mbView, ErrMsg) Then
                Return True
            Else
                ModuleLog("Error in zzzDownloadFile_Internal():" & ErrMsg, SeverityLvl.ErrorNotify, False, False)
                Return False
            End If
        Else
            ErrMsg = ErrMsg & "You do not have enough permission to access this file."
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sends a file as the HTTP response. Headers and buffered content are cleared, buffering is
    ''' turned off, and the MIME type is chosen from the extension. The file is then written with
    ''' WriteFile before Response.End finishes the request, which raises ThreadAbortException to
    ''' stop further page processing.
    ''' </summary>
    Private Function zzzDownloadFile_Internal(ByVal DirectoryPath As String, ByVal FileName As String, Optional mbView As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean

        ' Downloads a file from directory

        Dim success As Boolean = True
        Try
            Dim mimeType As String

            ' Clearing both headers and content discards anything the page had already queued, so
            ' the response carries only the file.
            HttpContext.Current.Response.ClearHeaders()
            HttpContext.Current.Response.ClearContent()
            ' With buffering off, output goes to the client as it is written instead of being held
            ' in memory until the end.
            HttpContext.Current.Response.BufferOutput = False

            ' Finds where the extension starts. 'report.pdf' has its last dot at 7, so Mid starts
            ' at 8 and yields 'pdf'. A name with no dot starts at 1 and compares the whole name.
            ' For 'a.' the start is capped by Len at 2 and yields '.'. Both of those cases fall to
            ' application/octet-stream.
            Dim intStartPos As Int16 = Math.Min(InStrRev(FileName, ".") + 1, Len(FileName))
            Select Case UCase(Mid(FileName, intStartPos))
                Case "ZIP"
                    mimeType = "application/x-zip-compressed"
                Case "PDF"
                    mimeType = "application/pdf"
                Case "GIF"
                    mimeType = "image/gif"
                Case "JPG"
                    mimeType = "image/jpeg"
                Case "PNG"
                    mimeType = "image/png"
                Case "HTM", "HTML"
                    mimeType = "text/html"
                Case "DOC"
                    mimeType = "application/msword"
                Case "TXT"
                    mimeType = "text/plain"
                Case Else
                    mimeType = "application/octet-stream"
            End Select
            HttpContext.Current.Response.ContentType = mimeType
            HttpContext.Current.Response.AddHeader("cache-control", "max-age=5")
            If mbView = True Then
                ' filename* with UTF-8 lets non-ASCII names through. inline asks the browser to
                ' display the file, and attachment asks it to save the file.
                HttpContext.Current.Response.AddHeader("Content-Disposition", "inline; filename*=UTF-8''" & HttpUtility.UrlEncode(FileName, System.Text.Encoding.UTF8))
            Else
                HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename*=UTF-8''" & HttpUtility.UrlEncode(FileName, System.Text.Encoding.UTF8))
            End If
            ' Content-Length comes from GenFileSize, which gives 0 when the file cannot be read.
            HttpContext.Current.Response.AddHeader("Content-Length", GenFileSize(DirectoryPath & "\" & FileName))

            If success Then
                ' HTML is tagged as UTF-8, so the browser does not have to guess its encoding.
                If mimeType = "text/html" Then HttpContext.Current.Response.Charset = "utf-8"
                ' Using WriteFile
                HttpContext.Current.Response.WriteFile(DirectoryPath & "\" & FileName)
                zzzDownloadFile_Internal = True
                HttpContext.Current.Response.End()
            Else
                ' Using BitTransmit
                Return BitTransmit(DirectoryPath & "\" & FileName, ErrMsg)
            End If
        Catch ex As Exception
            ErrMsg = ErrMsg & "<LI>Unable to download file. Please try again and contact your system administrator if this problem persists."
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Streams a file in 1,024-byte pieces with BinaryWrite and ends the response. The last piece
    ''' is shortened to what is left, so a 2,500-byte file goes out as 1,024, 1,024 and 452 bytes.
    ''' Errors are logged and reported through ErrMsg. Finally closes the reader and the stream
    ''' whether or not the transfer completed.
    ''' </summary>
    Friend Function BitTransmit(ByVal FullPath As String, Optional ByRef ErrMsg As String = "") As Boolean

        Dim fs As FileStream = Nothing
        Dim br As BinaryReader = Nothing
        Dim fi As FileInfo = Nothing
        Try
            fi = New FileInfo(FullPath)
            fs = New FileStream(fi.FullName, FileMode.Open, FileAccess.Read)
            Dim flen As Long
            ' sent is the chunk size. It changes only on the last pass, where it shrinks to the
            ' remaining byte count.
            Dim sent As Long = 1024
            Dim offset As Long = 0
            flen = fs.Length
            br = New BinaryReader(fs)
            While offset < flen
                If flen < offset + sent Then
                    sent = flen - offset
                End If
                HttpContext.Current.Response.BinaryWrite(br.ReadBytes(sent))
                offset = offset + sent
            End While
            fs.Close()
            fs = Nothing
            BitTransmit = True

            ' Response.End is reached only after the whole file has been written and BitTransmit
            ' has been set to True.
            HttpContext.Current.Response.End()
        Catch ex As Exception
            ErrMsg = ErrMsg _
                & "Unable to download file. Please try again and contact your system administrator if this problem persists."
            ModuleLog("Exception in BitTransmit DL file: " & ex.Message, SeverityLvl.ErrorNotify, False, False)
        Finally
            If Not br Is Nothing Then
                br.Close()
                br = Nothing
            End If
            If Not fs Is Nothing Then
                fs.Close()
                fs = Nothing
            End If
            If Not fi Is Nothing Then
                fi = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns True whenever the folder exists on disk, even if the user has no rights. Permission
    ''' detail goes only into info, and only when checkForPermission is True.
    ''' </summary>
    Friend Function folderExists(ByVal RootID As Integer, ByVal path As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByVal Permission As Integer = FMPermissions.Read, Optional ByVal checkForPermission As Boolean = False, Optional ByRef info As folderExistsInfo = folderExistsInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        Dim sFolderPath As String


        If isRelativeToRootDir Then
            sFolderPath = GetRootDir(RootID) & path
        Else
            sFolderPath = path
        End If

        ' Physical existence is checked before the database, so a folder that exists only in
        ' tblFMDirs returns False.
        If IO.Directory.Exists(sFolderPath) Then
            info = folderExistsInfo.DirExistsPhysically
            If checkForPermission = True Then
                Dim permInfo As New haveDirectoryPermissionInfo
                ' path is passed on together with isRelativeToRootDir, so an absolute path has the
                ' root stripped inside haveDirectoryPermissions2. Every 'have' result, including
                ' edit and security, collapses to HavePermissionToView.
                Dim bHavePermission As Boolean = haveDirectoryPermissions2(RootID, path, isRelativeToRootDir, Permission, permInfo, errMsg)
                Select Case permInfo
                    Case haveDirectoryPermissionInfo.DirDoesNotExistInDatabase
                        info = folderExistsInfo.DirExistsPhysicallyButNotInDatabase
                    Case haveDirectoryPermissionInfo.DirExistsInDatabaseHavePermission
                        info = folderExistsInfo.DirExistsPhysicallyHavePermissionToView
                    Case haveDirectoryPermissionInfo.DirExistsInDatabaseHaveAddOnlyPermission
                        info = folderExistsInfo.DirExistsPhysicallyHavePermissionToView
                    Case haveDirectoryPermissionInfo.DirExistsInDatabaseHaveViewPermission
                        info = folderExistsInfo.DirExistsPhysicallyHavePermissionToView
                    Case haveDirectoryPermissionInfo.DirExistsInDatabaseHaveEditPermission
                        info = folderExistsInfo.DirExistsPhysicallyHavePermissionToView
                    Case haveDirectoryPermissionInfo.DirExistsInDatabaseHaveSecPermission
                        info = folderExistsInfo.DirExistsPhysicallyHavePermissionToView
                    Case haveDirectoryPermissionInfo.DirExistsInDatabaseNoPermission
                        info = folderExistsInfo.DirExistsPhysicallyNoPermissionToView
                    Case haveDirectoryPermissionInfo.Undefined
                        info = folderExistsInfo.Undefined
                    Case Else
                        info = folderExistsInfo.Undefined
                End Select
            End If
            Return True
        Else
            ' A missing folder appends this message to whatever the caller already had in errMsg
            ' and leaves info as the caller passed it.
            errMsg = errMsg & "The folder does not exist."
        End If

        Return False
    End Function

    ''' <summary>
    ''' Creates the folder on disk only; the matching database rows are written separately by
    ''' insertFolderIntoDB or insertFolderIntoDB2. Checks run in the order name, parent exists,
    ''' target absent, permission, so an earlier failure hides later ones.
    ''' </summary>
    Friend Function createFolder(ByVal RootID As Integer, ByVal DirectoryPath As String, ByVal newFolderName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef errType As createFolderError = createFolderError.Undefined, Optional ByRef errMsg As String = "", Optional ByVal DetailedErrMsg As Boolean = False) As Boolean

        'Creates a sub-folder under a relative directory path from root directory
        'Note that a folder with same name might already exists, can change to add a name appender if it exists

        'If folder name contains invalid characters return false
        If newFolderName.IndexOfAny("\/:*?""<>|") >= 0 Then
            ' Unlike the other messages, this one replaces errMsg instead of appending to it.
            errMsg = "A folder name cannot contain any of the following characters: \/:*?" & Chr(34) & "<>|"
            errType = createFolderError.InvalidCharacters
            Return False
        End If

        'Get full path of directory to create sub-folder under depending on if Directory path is relative to root Directory
        Dim sParentDirFullPath As String
        If isRelativeToRootDir Then
            ' DirectoryPath is '' for the root itself or '\A\B' for a sub-folder. Root 'D:\S',
            ' DirectoryPath '\A' and newFolderName 'B' give 'D:\S\A\B'.
            sParentDirFullPath = GetRootDir(RootID) & DirectoryPath
        Else
            sParentDirFullPath = DirectoryPath
        End If
        Dim sNewFolderFullPath As String = sParentDirFullPath & "\" & newFolderName
        Dim sDebug As String
        ' Full paths go into the message only when DetailedErrMsg is set. Otherwise sDebug is ''
        ' and the messages carry no disk paths.
        If DetailedErrMsg Then
            sDebug = vbCrLf & "(Parent:" & sParentDirFullPath & ",Folder:" & sNewFolderFullPath & ")"
        Else
            sDebug = ""
        End If

        ' Create folder only if the parent directory exists and the new directory does not exist
        If Not IO.Directory.Exists(sParentDirFullPath) Then
            errMsg = errMsg & "The parent folder you are trying to create a sub-folder in does not exist." & sDebug
            errType = createFolderError.ParentDirDoesNotExist
            Return False
        End If
        If IO.Directory.Exists(sNewFolderFullPath) Then
            errMsg = errMsg & "The folder you are trying to create already exists." & sDebug
            errType = createFolderError.DirExistsPhysically
            Return False
        End If

        ' Check acl/db to determine if current user has permission to add a folder here, if it does create folder
        If haveDirectoryPermissions2(RootID, DirectoryPath, isRelativeToRootDir, 2, , errMsg) Or haveDirectoryPermissions2(RootID, DirectoryPath, isRelativeToRootDir, 3, , errMsg) Then
            ' Either permission 2 or permission 3 on the parent allows creation;
            ' haveDirectoryPermissions2 maps these to Edit and AddOnly. Both checks run because Or
            ' does not short-circuit. CreateSubdirectory errors, such as access denied by the file
            ' system, are caught and reported as Undefined.
            Try
                Dim di As New IO.DirectoryInfo(sParentDirFullPath)
                di.CreateSubdirectory(newFolderName)
                errType = createFolderError.Success
                Return True
            Catch ex As Exception
                errMsg = errMsg & ex.Message & sDebug
                errType = createFolderError.Undefined
                Return False
            End Try

        Else
            errMsg = errMsg & "You do not have permissions to create a directory here." & sDebug
            errType = createFolderError.NoPermissions
            Return False

        End If

    End Function

    ''' <summary>
    ''' Follows the same checks and order as createFolder, and likewise changes only the disk.
    ''' </summary>
    Friend Function createFolder2(ByVal RootID As Integer, ByVal DirectoryPath As String, ByVal newFolderName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef errType As createFolderError = createFolderError.Undefined, Optional ByRef errMsg As String = "", Optional ByVal DetailedErrMsg As Boolean = False) As Boolean

        'Creates a sub-folder under a relative directory path from root directory
        'Note that a folder with same name might already exists, can change to add a name appender if it exists

        'If folder name contains invalid characters return false
        If newFolderName.IndexOfAny("\/:*?""<>|") >= 0 Then
            errMsg = "A folder name cannot contain any of the following characters: \/:*?" & Chr(34) & "<>|"
            errType = createFolderError.InvalidCharacters
            Return False
        End If

        'Get full path of directory to create sub-folder under depending on if Directory path is relative to root Directory
        Dim sParentDirFullPath As String
        If isRelativeToRootDir Then
            sParentDirFullPath = GetRootDir(RootID) & DirectoryPath
        Else
            sParentDirFullPath = DirectoryPath
        End If
        Dim sNewFolderFullPath As String = sParentDirFullPath & "\" & newFolderName
        Dim sDebug As String
        If DetailedErrMsg Then
            sDebug = vbCrLf & "(Parent:" & sParentDirFullPath & ",Folder:" & sNewFolderFullPath & ")"
        Else
            sDebug = ""
        End If

        ' Create folder only if the parent directory exists and the new directory does not exist
        If Not IO.Directory.Exists(sParentDirFullPath) Then
            errMsg = errMsg & "The parent folder you are trying to create a sub-folder in does not exist." & sDebug
            errType = createFolderError.ParentDirDoesNotExist
            Return False
        End If
        If IO.Directory.Exists(sNewFolderFullPath) Then
            errMsg = errMsg & "The folder you are trying to create already exists." & sDebug
            errType = createFolderError.DirExistsPhysically
            Return False
        End If

        ' Check acl/db to determine if current user has permission to add a folder here, if it does create folder
        If haveDirectoryPermissions2(RootID, DirectoryPath, isRelativeToRootDir, 2, , errMsg) Or haveDirectoryPermissions2(RootID, DirectoryPath, isRelativeToRootDir, 3, , errMsg) Then
            Try
                Dim di As New IO.DirectoryInfo(sParentDirFullPath)
                di.CreateSubdirectory(newFolderName)
                errType = createFolderError.Success
                Return True
            Catch ex As Exception
                errMsg = errMsg & ex.Message & sDebug
                errType = createFolderError.Undefined
                Return False
            End Try

        Else
            errMsg = errMsg & "You do not have permissions to create a directory here." & sDebug
            errType = createFolderError.NoPermissions
            Return False

        End If

    End Function

    ''' <summary>
    ''' Adds the new folder's rows to tblFMDirectoriesPermission and, when tblFMDirs lacks the
    ''' folder, also calls insertFolderIntoDB2. DirectoryPath is the parent, and only the parent's
    ''' presence on disk is checked. It can therefore run before or after the sub-folder itself is
    ''' created.
    ''' </summary>
    Friend Function insertFolderIntoDB(ByVal RootID As Integer, ByVal DirectoryPath As String, ByVal newFolderName As String, Optional ByVal permissions As Hashtable = Nothing, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef errType As insertFolderError = insertFolderError.Undefined, Optional ByRef errMsg As String = "") As Boolean

        'Inserts record for folder into database with appropriate permission if it was decided to allowed such action

        'Get full path of directory to create sub-folder under depending on if Directory path is relative to root Directory
        Dim fullDirectoryPath As String
        Dim relativeDirectoryPath As String

        If isRelativeToRootDir Then
            fullDirectoryPath = GetRootDir(RootID) & DirectoryPath
            relativeDirectoryPath = DirectoryPath
        Else
            fullDirectoryPath = DirectoryPath
            relativeDirectoryPath = DirectoryPath.Replace(GetRootDir(RootID), "")
        End If
        ' The new folder's relative path is the parent plus the name. Parent '\A' and 'B' give
        ' '\A\B', and the root parent '' gives '\B'.
        Dim sNewFolderDirRel As String = relativeDirectoryPath & "\" & newFolderName

        'Stop insert if directory not physically exists
        If IO.Directory.Exists(fullDirectoryPath) = False Then
            errMsg = errMsg & "The folder you are trying to insert into the database does not exist."
            errType = insertFolderError.DirDoesNotExistPhysically
            Return False
        End If

        Dim sPermSelSql As String
        Dim sPermInsSql As String
        Dim sTest As String

        Dim dt As DataTable = Nothing
        Dim dr As DataRow

        'If permission hashtable was not supplied, copy from parent directory
        If IsNothing(permissions) Then
            permissions = New Hashtable
            ' Without a supplied table, each permission's Target is copied from the parent's row,
            ' so a new folder starts with its parent's rights.
            sPermSelSql = "SELECT Permission, Target FROM tblFMDirectoriesPermission WHERE RootID=" & RootID & " AND DirectoryPath=" & SQLQuotes(relativeDirectoryPath, DBType.DBStringN)
            If ExecSQLDR(sPermSelSql, dt, 240, False, "") > 0 Then
                For Each dr In dt.Rows
                    permissions(NZStr(dr("Permission"), "")) = dr("Target")
                Next
            Else
                ModuleLog("Err in insertFolderIntoDB" & vbCrLf & "SQL: " & sPermSelSql, SeverityLvl.ErrorNotify, False, False)
            End If
        Else
            ' A supplied table is completed with '' for any of keys 1 to 5 it lacks, so each of
            ' the five INSERTs below has a value.
            If permissions.ContainsKey("1") = False Then permissions("1") = ""
            If permissions.ContainsKey("2") = False Then permissions("2") = ""
            If permissions.ContainsKey("3") = False Then permissions("3") = ""
            If permissions.ContainsKey("4") = False Then permissions("4") = ""
            If permissions.ContainsKey("5") = False Then permissions("5") = ""
        End If

        Dim sRecipientString As String = HttpContext.Current.Session("RecipientString")
        ' One batch both decides and acts. If the new path already has rows, it returns the count
        ' of Permission 4 rows that match the user's recipient predicate (0 or 1). Otherwise it
        ' inserts five rows, one per permission, and returns '-1'.
        sPermInsSql = "IF EXISTS (SELECT DirectoryPath FROM tblFMDirectoriesPermission WHERE RootID=" & RootID & " AND DirectoryPath=" & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & ")"
        sPermInsSql = sPermInsSql & " BEGIN SELECT COUNT(DISTINCT Permission) AS C FROM tblFMDirectoriesPermission WHERE RootID=" & RootID & " AND DirectoryPath=" & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & " AND Permission=4 AND " & sRecipientString
        sPermInsSql = sPermInsSql & " END ELSE BEGIN"
        ' The hashtable keys are the text '1' to '5', and the literal permission number in each
        ' INSERT lines up with its key.
        sPermInsSql = sPermInsSql & " INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES (" & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & ",1," & SQLQuotes(permissions("1"), DBType.DBStringN) & "," & RootID & ")"
        sPermInsSql = sPermInsSql & " INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES (" & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & ",2," & SQLQuotes(permissions("2"), DBType.DBStringN) & "," & RootID & ")"
        sPermInsSql = sPermInsSql & " INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES (" & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & ",3," & SQLQuotes(permissions("3"), DBType.DBStringN) & "," & RootID & ")"
        sPermInsSql = sPermInsSql & " INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES (" & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & ",4," & SQLQuotes(permissions("4"), DBType.DBStringN) & "," & RootID & ")"
        sPermInsSql = sPermInsSql & " INSERT INTO tblFMDirectoriesPermission (DirectoryPath, Permission, Target, RootID) VALUES (" & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & ",5," & SQLQuotes(permissions("5"), DBType.DBStringN) & "," & RootID & ")"
        sPermInsSql = sPermInsSql & " SELECT '-1'"
        sPermInsSql = sPermInsSql & " END"
        sTest = NZStr(ExecSQLScalar(sPermInsSql, 240, False, ""), "")
        ' Runs regardless of the first batch's result, so tblFMDirs also gets the folder when
        ' tblFMDirectoriesPermission already had it. Nothing is passed as the permission table, so
        ' insertFolderIntoDB2 copies grants from the parent in tblFMDirs. Its result is not used.
        If Not directoryExistsInDatabase2(RootID, sNewFolderDirRel) Then insertFolderIntoDB2(RootID, DirectoryPath, newFolderName, Nothing, isRelativeToRootDir)

        ' '-1' means the rows were inserted. '0' or '1' mean the path was already present, and
        ' whether the user matched its Permission 4 row decides the message. Every value except
        ' '-1' returns False.
        Select Case sTest
            Case "-1"
                errType = insertFolderError.Success
                Return True
            Case "0"
                errMsg = errMsg & "The folder you are trying to insert into the database already exist in the database, but you do not have permission to view it."
                errType = insertFolderError.DirExistsInDatabaseNoPermissionToView
            Case "1"
                errMsg = errMsg & "The folder you are trying to insert into the database already exist in the database."
                errType = insertFolderError.DirExistsInDatabaseHavePermissionToView
            Case Else
                errMsg = errMsg & "Unknown error, cannot insert folder into database."
                errType = insertFolderError.Undefined
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Writes the new folder to tblFMDirs and its grant rows to tblFMDirPermissions. Grants are
    ''' carried as a Hashtable keyed '1' to '5', whose values list entries of the form
    ''' 'id•isLogin•fromAD' joined by '|'. As in insertFolderIntoDB, DirectoryPath is the parent,
    ''' and only the parent must exist on disk.
    ''' </summary>
    Friend Function insertFolderIntoDB2(ByVal RootID As Integer, ByVal DirectoryPath As String, ByVal newFolderName As String, Optional ByVal permissions As Hashtable = Nothing, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef errType As insertFolderError = insertFolderError.Undefined, Optional ByRef errMsg As String = "") As Boolean

        Dim dirID As Integer
        Dim success As Boolean
        'Inserts record for folder into database with appropriate permission if it was decided to allowed such action

        'Get full path of directory to create sub-folder under depending on if Directory path is relative to root Directory
        Dim fullDirectoryPath As String
        Dim relativeDirectoryPath As String

        If isRelativeToRootDir Then
            fullDirectoryPath = GetRootDir(RootID) & DirectoryPath
            relativeDirectoryPath = DirectoryPath
        Else
            fullDirectoryPath = DirectoryPath
            relativeDirectoryPath = DirectoryPath.Replace(GetRootDir(RootID), "")
        End If
        Dim sNewFolderDirRel As String = relativeDirectoryPath & "\" & newFolderName

        'Stop insert if directory not physically exists
        If IO.Directory.Exists(fullDirectoryPath) = False Then
            errMsg = errMsg & "The folder you are trying to insert into the database does not exist."
            errType = insertFolderError.DirDoesNotExistPhysically
            Return False
        End If

        Dim sDirInsSql As String
        Dim sPermSelSql As String
        Dim sPermInsSql As String
        Dim iResult As Integer

        ' Looks up the parent's DirID and inserts the folder only if its path is not yet recorded
        ' for the root. It then returns MIN(DirID) for the path, so a repeated call returns the
        ' existing record's ID instead of adding another. With no parent row, @ParentDirID stays
        ' NULL and the folder is inserted without a parent.
        sDirInsSql = "DECLARE @ParentDirID int; SELECT @ParentDirID = DirID FROM tblFMDirs WHERE DirectoryPath = " & SQLQuotes(relativeDirectoryPath, DBType.DBStringN) & " AND RootID = " & RootID & "; IF NOT EXISTS (SELECT DirID FROM tblFMDirs WHERE RootID = " & RootID & " AND DirectoryPath = " & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & ") INSERT INTO tblFMDirs (RootID, DirectoryPath, ParentDirID) VALUES (" & RootID & ", " & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & ", @ParentDirID); SELECT MIN(DirID) FROM tblFMDirs WHERE RootID = " & RootID & " AND DirectoryPath = " & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & ";"
        ' CInt expects the batch to return the new or existing DirID. That ID is then used in
        ' every grant INSERT below.
        dirID = CInt(ExecSQLScalar(sDirInsSql, 240, False, ""))

        Dim dt As DataTable = Nothing
        Dim dr As DataRow

        'If permission hashtable was not supplied, copy from parent directory
        If IsNothing(permissions) Then
            permissions = New Hashtable
            ' Copies the parent's grants, encoding each row into its permission key. Example: two
            ' permission-2 rows, (15, 1, 0) and (8, 0, 1), give key '2' the value '15•1•0|8•0•1'.
            sPermSelSql = "SELECT Permission, FMGroupIDOrLoginID, IsLoginID, FromAD FROM tblFMDirs FMD INNER JOIN tblFMDirPermissions FMDP ON FMD.DirID = FMDP.DirID WHERE RootID = " & RootID & " AND DirectoryPath = " & SQLQuotes(relativeDirectoryPath, DBType.DBStringN)
            If ExecSQLDR(sPermSelSql, dt, 240, False, "") > 0 Then
                For Each dr In dt.Rows
                    ' Hashtable returns Nothing for a missing key, which IsNullOrEmpty treats as
                    ' empty. The first row of a permission therefore starts the list, and later
                    ' rows append after '|'.
                    If String.IsNullOrEmpty(permissions(NZStr(dr("Permission"), ""))) Then
                        permissions(NZStr(dr("Permission"), "")) = dr("FMGroupIDOrLoginID") & "•" & dr("IsLoginID") & "•" & dr("FromAD")
                    Else
                        permissions(NZStr(dr("Permission"), "")) = permissions(NZStr(dr("Permission"), "")) & "|" & dr("FMGroupIDOrLoginID") & "•" & dr("IsLoginID") & "•" & dr("FromAD")
                    End If
                Next
            Else
                ModuleLog("Err in insertFolderIntoDB" & vbCrLf & "SQL: " & sPermSelSql, SeverityLvl.ErrorNotify, False, False)
            End If
        Else
            If permissions.ContainsKey("1") = False Then permissions("1") = ""
            If permissions.ContainsKey("2") = False Then permissions("2") = ""
            If permissions.ContainsKey("3") = False Then permissions("3") = ""
            If permissions.ContainsKey("4") = False Then permissions("4") = ""
            If permissions.ContainsKey("5") = False Then permissions("5") = ""
        End If

        ' If the folder already has any grant rows, the batch only returns the count of distinct
        ' Permission 4 among them (0 or 1), without checking the user. Otherwise it runs the
        ' INSERTs and returns '-1'. With no grants to insert, the ELSE branch still returns '-1'.
        sPermInsSql = "IF EXISTS (SELECT FMD.DirID FROM tblFMDirs FMD INNER JOIN tblFMDirPermissions FMDP ON FMD.DirID = FMDP.DirID WHERE RootID=" & RootID & " AND DirectoryPath=" & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & ")"
        sPermInsSql = sPermInsSql & " BEGIN SELECT COUNT(DISTINCT Permission) AS C FROM tblFMDirs FMD INNER JOIN tblFMDirPermissions FMDP ON FMD.DirID = FMDP.DirID WHERE RootID=" & RootID & " AND DirectoryPath=" & SQLQuotes(sNewFolderDirRel, DBType.DBStringN) & " AND Permission=4"
        sPermInsSql = sPermInsSql & " END ELSE BEGIN"

        Dim arPerm1() As String
        Dim arPerm2() As String
        Dim arPerm3() As String
        Dim arPerm4() As String
        Dim arPerm5() As String

        ' Each '|' entry must split on '•' into three parts: group-or-login ID, IsLoginID and
        ' FromAD. Fewer parts make index 2 throw. The same pattern repeats for keys 2 to 5, with
        ' the permission number written as a literal.
        If Not String.IsNullOrEmpty(permissions("1")) Then
            For Each Perm As String In permissions("1").split("|")
                arPerm1 = Perm.Split("•")

                sPermInsSql = sPermInsSql & " INSERT INTO tblFMDirPermissions (DirID, FMGroupIDOrLoginID, IsLoginID, Permission, FromAD) VALUES (" & dirID & ", " & SQLQuotes(arPerm1(0), DBType.DBStringN) & "," & SQLQuotes(arPerm1(1), DBType.DBStringN) & ", 1, " & SQLQuotes(arPerm1(2), DBType.DBStringN) & ");"
            Next
        End If

        If Not String.IsNullOrEmpty(permissions("2")) Then
            For Each Perm As String In permissions("2").split("|")
                arPerm2 = Perm.Split("•")

                sPermInsSql = sPermInsSql & " INSERT INTO tblFMDirPermissions (DirID, FMGroupIDOrLoginID, IsLoginID, Permission, FromAD) VALUES (" & dirID & ", " & SQLQuotes(arPerm2(0), DBType.DBStringN) & "," & SQLQuotes(arPerm2(1), DBType.DBStringN) & ", 2, " & SQLQuotes(arPerm2(2), DBType.DBStringN) & ");"
            Next
        End If

        If Not String.IsNullOrEmpty(permissions("3")) Then
            For Each Perm As String In permissions("3").split("|")
                arPerm3 = Perm.Split("•")

                sPermInsSql = sPermInsSql & " INSERT INTO tblFMDirPermissions (DirID, FMGroupIDOrLoginID, IsLoginID, Permission, FromAD) VALUES (" & dirID & ", " & SQLQuotes(arPerm3(0), DBType.DBStringN) & "," & SQLQuotes(arPerm3(1), DBType.DBStringN) & ", 3, " & SQLQuotes(arPerm3(2), DBType.DBStringN) & ");"
            Next
        End If

        If Not String.IsNullOrEmpty(permissions("4")) Then
            For Each Perm As String In permissions("4").split("|")
                arPerm4 = Perm.Split("•")

                sPermInsSql = sPermInsSql & " INSERT INTO tblFMDirPermissions (DirID, FMGroupIDOrLoginID, IsLoginID, Permission, FromAD) VALUES (" & dirID & ", " & SQLQuotes(arPerm4(0), DBType.DBStringN) & "," & SQLQuotes(arPerm4(1), DBType.DBStringN) & ", 4, " & SQLQuotes(arPerm4(2), DBType.DBStringN) & ");"
            Next
        End If

        If Not String.IsNullOrEmpty(permissions("5")) Then
            For Each Perm As String In permissions("5").split("|")
                arPerm5 = Perm.Split("•")

                sPermInsSql = sPermInsSql & " INSERT INTO tblFMDirPermissions (DirID, FMGroupIDOrLoginID, IsLoginID, Permission, FromAD) VALUES (" & dirID & ", " & SQLQuotes(arPerm5(0), DBType.DBStringN) & "," & SQLQuotes(arPerm5(1), DBType.DBStringN) & ", 5, " & SQLQuotes(arPerm5(2), DBType.DBStringN) & ");"
            Next
        End If

        sPermInsSql = sPermInsSql & " SELECT '-1'"
        sPermInsSql = sPermInsSql & " END"
        ' iResult is an Integer; the comparisons below against string literals are done by Visual
        ' Basic after converting to numbers.
        iResult = CInt(ExecSQLScalar(sPermInsSql, 240, False, ""))

        If iResult = "-1" Then
            errType = insertFolderError.Success
            Return True
        ElseIf iResult = "0" Then
            ' This branch sets no return value and reaches the final Return success, which is
            ' still False.
            errMsg = errMsg & "The folder you are trying to insert into the database already exist in the database, but you do not have permission to view it."
            ModuleLog("modFMCore.insertFolderIntoDB. The folder you are trying to insert into the database already exist in the database, but you do not have permission to view it. Query: " & sPermInsSql & "", SeverityLvl.DebugInfo, False, False)
            errType = insertFolderError.DirExistsInDatabaseNoPermissionToView
        ElseIf iResult = "1" Then
            errMsg = errMsg & "The folder you are trying to insert into the database already exist in the database."
            ModuleLog("modFMCore.insertFolderIntoDB. The folder you are trying to insert into the database already exist in the database. Query: " & sPermInsSql & "", SeverityLvl.DebugInfo, False, False)
            errType = insertFolderError.DirExistsInDatabaseHavePermissionToView
            Return False
        Else
            errMsg = errMsg & "Unknown error, cannot insert folder into database."
            ModuleLog("modFMCore.insertFolderIntoDB. Unknown error, cannot insert folder into database. Query: " & sPermInsSql & "", SeverityLvl.DebugInfo, False, False)
            errType = insertFolderError.Undefined
            Return False
        End If

        Return success
    End Function

    ''' <summary>
    ''' Moves or renames a folder on disk, then in both database forms. A move within the same
    ''' parent of the same root counts as a rename and needs permission 2 on the folder. Any other
    ''' move also needs permission 2 on the destination parent. The folder is moved on disk before
    ''' any database change.
    ''' </summary>
    Friend Function folderMove(ByVal srcRootID As Integer, ByVal srcDirectoryPath As String, ByVal srcFolderName As String, ByVal destRootID As Integer, ByVal destDirectoryPath As String, ByVal destFolderName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef info As moveFolderInfo = moveFolderInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        'Moves (rename) a given folder from a give path to another path.

        'If folder name contains invalid characters return false
        If destFolderName.IndexOfAny("\/:*?""<>|") >= 0 Then
            errMsg = "A folder name cannot contain any of the following characters: \/:*?" & Chr(34) & "<>|"
            info = moveFolderInfo.InvalidCharacters
            Return False
        End If

        Dim srcDirectoryPathFullPath As String
        Dim destDirectoryPathFullPath As String
        Dim srcFolderFullPath As String
        Dim destFolderFullPath As String

        Dim srcDirectoryPathRelative As String
        Dim destDirectoryPathRelative As String
        Dim srcFolderRelativePath As String
        Dim destFolderRelativePath As String

        ' Full paths are the root plus the relative parts. Source root 'D:\S', '\A' and 'B' give
        ' 'D:\S\A\B', while the relative form '\A\B' is what the database stores.
        If isRelativeToRootDir Then
            srcDirectoryPathFullPath = GetRootDir(srcRootID) & srcDirectoryPath
            srcDirectoryPathRelative = srcDirectoryPath
            destDirectoryPathFullPath = GetRootDir(destRootID) & destDirectoryPath
            destDirectoryPathRelative = destDirectoryPath
        Else
            srcDirectoryPathFullPath = srcDirectoryPath
            ' As in haveDirectoryPermissions2, every occurrence of the root path is removed to get
            ' the relative form.
            srcDirectoryPathRelative = srcDirectoryPath.Replace(GetRootDir(srcRootID), "")
            destDirectoryPathFullPath = destDirectoryPath
            destDirectoryPathRelative = destDirectoryPath.Replace(GetRootDir(destRootID), "")
        End If
        srcFolderFullPath = srcDirectoryPathFullPath & "\" & srcFolderName
        destFolderFullPath = destDirectoryPathFullPath & "\" & destFolderName

        srcFolderRelativePath = srcDirectoryPathRelative & "\" & srcFolderName
        destFolderRelativePath = destDirectoryPathRelative & "\" & destFolderName

        'Check source directory, destination directory and permissions for old and new folder location before moving folder
        If Not IO.Directory.Exists(srcFolderFullPath) Then
            errMsg = errMsg & "The folder you are trying to move does not exist."
            info = moveFolderInfo.SourceFolderDoesNotExist
            Return False
        End If
        If IO.Directory.Exists(destFolderFullPath) Then
            errMsg = errMsg & "The destination folder already exists."
            info = moveFolderInfo.DestinationFolderExists
            Return False
        End If
        If Not IO.Directory.Exists(destDirectoryPathFullPath) Then
            errMsg = errMsg & "The destination parent folder does not exist."
            info = moveFolderInfo.DestinationParentFolderDoesNotExist
            Return False
        End If

        ' StrComp with CompareMethod.Text ignores case, so '\Docs' and '\docs' count as the same
        ' parent and the move is treated as a rename.
        If srcRootID = destRootID And StrComp(srcDirectoryPathRelative, destDirectoryPathRelative, CompareMethod.Text) = 0 Then 'Check if source directory is the same at destination directory (renaming)
            If Not haveDirectoryPermissions2(srcRootID, srcFolderRelativePath, True, 2) Then
                errMsg = errMsg & "You do not have permission on the current folder to rename it."
                info = moveFolderInfo.NoPermissionToSourceFolder
                Return False
            End If
        Else
            ' A move needs permission 2 on the folder being moved and, in the next check, on the
            ' destination parent. Unlike renaming a file, permission 3 is not enough here.
            If Not haveDirectoryPermissions2(srcRootID, srcFolderRelativePath, True, 2) Then
                errMsg = errMsg & "You do not have permission on the current folder to move it."
                info = moveFolderInfo.NoPermissionToSourceFolder
                Return False
            End If
            If Not haveDirectoryPermissions2(destRootID, destDirectoryPathRelative, True, 2) Then
                errMsg = errMsg & "You do not have permission in the destination parent folder to move this folder there."
                info = moveFolderInfo.NoPermissionToDestinationParentFolder
                Return False
            End If
        End If

        'Move physical folder
        Try
            ' Directory.Move cannot cross volumes, so roots on different drives make this throw.
            ' The error is reported as Undefined before the database is touched.
            System.IO.Directory.Move(srcFolderFullPath, destFolderFullPath)
            If LogMoveOrRename Then LogAction(destRootID, destFolderRelativePath, "", "MD", "From: " & srcFolderFullPath) 'Log
        Catch ex As Exception
            errMsg = errMsg & ex.Message
            info = moveFolderInfo.Undefined
            Return False
        End Try

        'Move folder in database
        folderMove_Database2(srcRootID, srcFolderRelativePath, destRootID, destFolderRelativePath, NZInt(ExecSQLScalar("SELECT DirID FROM tblFMDirs WHERE RootID = " & destRootID & " AND DirectoryPath = " & SQLQuotes(destDirectoryPathRelative, DBType.DBStringN) & ";", 240, False, ""), 0), True, errMsg)
        ' The tblFMDirs update runs first, with the destination parent's DirID looked up by path
        ' (0 if none), and its result is ignored. The return of folderMove_Database on
        ' tblFMDirectoriesPermission alone decides Success or ErrorWhenUpdatingDatabase.
        If folderMove_Database(srcRootID, srcFolderRelativePath, destRootID, destFolderRelativePath, True, errMsg) Then
            info = moveFolderInfo.Success
            Return True
        Else
            info = moveFolderInfo.ErrorWhenUpdatingDatabase
            Return False
        End If

    End Function

    ''' <summary>
    ''' Uses the same disk steps and permission rules as folderMove, but only tblFMDirs is updated,
    ''' and that update's result decides Success. The destination parent's DirID is read before the
    ''' checks and is 0 when that path has no tblFMDirs row.
    ''' </summary>
    Friend Function folderMove2(ByVal srcRootID As Integer, ByVal srcDirectoryPath As String, ByVal srcFolderName As String, ByVal destRootID As Integer, ByVal destDirectoryPath As String, ByVal destFolderName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef info As moveFolderInfo = moveFolderInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        'Moves (rename) a given folder from a give path to another path.

        Dim destDirID As Integer

        'If folder name contains invalid characters return false
        If destFolderName.IndexOfAny("\/:*?""<>|") >= 0 Then
            errMsg = "A folder name cannot contain any of the following characters: \/:*?" & Chr(34) & "<>|"
            info = moveFolderInfo.InvalidCharacters
            Return False
        End If

        Dim srcDirectoryPathFullPath As String
        Dim destDirectoryPathFullPath As String
        Dim srcFolderFullPath As String
        Dim destFolderFullPath As String

        Dim srcDirectoryPathRelative As String
        Dim destDirectoryPathRelative As String
        Dim srcFolderRelativePath As String
        Dim destFolderRelativePath As String

        If isRelativeToRootDir Then
            srcDirectoryPathFullPath = GetRootDir(srcRootID) & srcDirectoryPath
            srcDirectoryPathRelative = srcDirectoryPath
            destDirectoryPathFullPath = GetRootDir(destRootID) & destDirectoryPath
            destDirectoryPathRelative = destDirectoryPath
        Else
            srcDirectoryPathFullPath = srcDirectoryPath
            srcDirectoryPathRelative = srcDirectoryPath.Replace(GetRootDir(srcRootID), "")
            destDirectoryPathFullPath = destDirectoryPath
            destDirectoryPathRelative = destDirectoryPath.Replace(GetRootDir(destRootID), "")
        End If

        destDirID = NZInt(ExecSQLScalar("SELECT DirID FROM tblFMDirs WHERE RootID = " & destRootID & " AND DirectoryPath = " & SQLQuotes(destDirectoryPathRelative, DBType.DBStringN) & ";", 240, False, ""), 0)

        srcFolderFullPath = srcDirectoryPathFullPath & "\" & srcFolderName
        destFolderFullPath = destDirectoryPathFullPath & "\" & destFolderName

        srcFolderRelativePath = srcDirectoryPathRelative & "\" & srcFolderName
        destFolderRelativePath = destDirectoryPathRelative & "\" & destFolderName

        'Check source directory, destination directory and permissions for old and new folder location before moving folder
        If Not IO.Directory.Exists(srcFolderFullPath) Then
            errMsg = errMsg & "The folder you are trying to move does not exist."
            info = moveFolderInfo.SourceFolderDoesNotExist
            Return False
        End If
        If IO.Directory.Exists(destFolderFullPath) Then
            errMsg = errMsg & "The destination folder already exists."
            info = moveFolderInfo.DestinationFolderExists
            Return False
        End If
        If Not IO.Directory.Exists(destDirectoryPathFullPath) Then
            errMsg = errMsg & "The destination parent folder does not exist."
            info = moveFolderInfo.DestinationParentFolderDoesNotExist
            Return False
        End If

        If srcRootID = destRootID And StrComp(srcDirectoryPathRelative, destDirectoryPathRelative, CompareMethod.Text) = 0 Then 'Check if source directory is the same at destination directory (renaming)
            If Not haveDirectoryPermissions2(srcRootID, srcFolderRelativePath, True, 2) Then
                errMsg = errMsg & "You do not have permission on the current folder to rename it."
                info = moveFolderInfo.NoPermissionToSourceFolder
                Return False
            End If
        Else
            If Not haveDirectoryPermissions2(srcRootID, srcFolderRelativePath, True, 2) Then
                errMsg = errMsg & "You do not have permission on the current folder to move it."
                info = moveFolderInfo.NoPermissionToSourceFolder
                Return False
            End If
            If Not haveDirectoryPermissions2(destRootID, destDirectoryPathRelative, True, 2) Then
                errMsg = errMsg & "You do not have permission in the destination parent folder to move this folder there."
                info = moveFolderInfo.NoPermissionToDestinationParentFolder
                Return False
            End If
        End If

        'Move physical folder
        Try
            System.IO.Directory.Move(srcFolderFullPath, destFolderFullPath)
            If LogMoveOrRename Then LogAction(destRootID, destFolderRelativePath, "", "MD", "From: " & srcFolderFullPath) 'Log
        Catch ex As Exception
            errMsg = errMsg & ex.Message
            info = moveFolderInfo.Undefined
            Return False
        End Try

        'Move folder in database
        If folderMove_Database2(srcRootID, srcFolderRelativePath, destRootID, destFolderRelativePath, destDirID, True, errMsg) Then
            info = moveFolderInfo.Success
            Return True
        Else
            info = moveFolderInfo.ErrorWhenUpdatingDatabase
            Return False
        End If

    End Function

    ''' <summary>
    ''' ID-based variant. Disk paths are still built from the given directory paths and names.
    ''' Permissions are checked with HaveDirPermissions on srcDirID and destDirID, and the database
    ''' move is done by MoveDir_DB with DirID.
    ''' </summary>
    Friend Function MoveDirFolder(ByVal srcRootID As Integer, ByVal srcDirID As Integer, ByVal srcDirectoryPath As String, ByVal DirID As Integer, ByVal srcFolderName As String, ByVal destRootID As Integer, ByVal destDirID As Integer, ByVal destDirectoryPath As String, ByVal destFolderName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef info As moveFolderInfo = moveFolderInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        'Moves (rename) a given folder from a give path to another path.

        'If folder name contains invalid characters return false
        If destFolderName.IndexOfAny("\/:*?""<>|") >= 0 Then
            errMsg = "A folder name cannot contain any of the following characters: \/:*?" & Chr(34) & "<>|"
            info = moveFolderInfo.InvalidCharacters
            Return False
        End If

        Dim srcDirectoryPathFullPath As String
        Dim destDirectoryPathFullPath As String
        Dim srcFolderFullPath As String
        Dim destFolderFullPath As String

        Dim srcDirectoryPathRelative As String
        Dim destDirectoryPathRelative As String
        Dim srcFolderRelativePath As String
        Dim destFolderRelativePath As String

        If isRelativeToRootDir Then
            srcDirectoryPathFullPath = GetRootDir(srcRootID) & srcDirectoryPath
            srcDirectoryPathRelative = srcDirectoryPath
            destDirectoryPathFullPath = GetRootDir(destRootID) & destDirectoryPath
            destDirectoryPathRelative = destDirectoryPath
        Else
            srcDirectoryPathFullPath = srcDirectoryPath
            srcDirectoryPathRelative = srcDirectoryPath.Replace(GetRootDir(srcRootID), "")
            destDirectoryPathFullPath = destDirectoryPath
            destDirectoryPathRelative = destDirectoryPath.Replace(GetRootDir(destRootID), "")
        End If
        srcFolderFullPath = srcDirectoryPathFullPath & "\" & srcFolderName
        destFolderFullPath = destDirectoryPathFullPath & "\" & destFolderName

        srcFolderRelativePath = srcDirectoryPathRelative & "\" & srcFolderName
        destFolderRelativePath = destDirectoryPathRelative & "\" & destFolderName

        'Check source directory, destination directory and permissions for old and new folder location before moving folder
        If Not IO.Directory.Exists(srcFolderFullPath) Then
            errMsg = errMsg & "The folder you are trying to move does not exist."
            info = moveFolderInfo.SourceFolderDoesNotExist
            Return False
        End If
        If IO.Directory.Exists(destFolderFullPath) Then
            errMsg = errMsg & "The destination folder already exists."
            info = moveFolderInfo.DestinationFolderExists
            Return False
        End If
        If Not IO.Directory.Exists(destDirectoryPathFullPath) Then
            errMsg = errMsg & "The destination parent folder does not exist."
            info = moveFolderInfo.DestinationParentFolderDoesNotExist
            Return False
        End If

        ' Here the folder paths themselves are compared, not their parents. The branch is taken
        ' only when the new name differs from the old one at most in letter case. A rename to
        ' another name goes to Else and needs permission 2 on both srcDirID and destDirID.
        If srcRootID = destRootID And StrComp(srcFolderRelativePath, destFolderRelativePath, CompareMethod.Text) = 0 Then 'Check if source directory is the same at destination directory (renaming)
            If Not HaveDirPermissions(srcRootID, srcDirID, 2) Then
                errMsg = errMsg & "You do not have permission on the current folder to rename it."
                info = moveFolderInfo.NoPermissionToSourceFolder
                Return False
            End If
        Else
            If Not HaveDirPermissions(srcRootID, srcDirID, 2) Then
                errMsg = errMsg & "You do not have permission on the current folder to move it."
                info = moveFolderInfo.NoPermissionToSourceFolder
                Return False
            End If
            If Not HaveDirPermissions(destRootID, destDirID, 2) Then
                errMsg = errMsg & "You do not have permission in the destination parent folder to move this folder there."
                info = moveFolderInfo.NoPermissionToDestinationParentFolder
                Return False
            End If
        End If

        'Move physical folder
        Try
            System.IO.Directory.Move(srcFolderFullPath, destFolderFullPath)
            If LogMoveOrRename Then LogAction(destRootID, destFolderRelativePath, "", "MD", "From: " & srcFolderFullPath) 'Log
        Catch ex As Exception
            errMsg = errMsg & ex.Message
            info = moveFolderInfo.Undefined
            Return False
        End Try

        'Move folder in database
        If MoveDir_DB(srcRootID, DirID, destRootID, destDirID, errMsg, destFolderName) Then
            ' MoveDir_DB rebuilds the path from the destination parent's stored path and
            ' destFolderName. The database path therefore follows destDirID, not
            ' destDirectoryPath.
            info = moveFolderInfo.Success
            Return True
        Else
            info = moveFolderInfo.ErrorWhenUpdatingDatabase
            Return False
        End If

    End Function

    ''' <summary>
    ''' Rewrites the folder and its descendants in tblFMDirectoriesPermission. The old prefix is cut
    ''' by length, the new one is put in front, and RootID is set to the destination. It returns
    ''' True whatever the batch did.
    ''' </summary>
    Friend Function folderMove_Database(ByVal srcRootID As Integer, ByVal srcFolderName As String, ByVal destRootID As Integer, ByVal destFolderName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef errMsg As String = "") As Boolean
        'Moves (rename) a given folder from a give path to another path.

        Dim srcFolderRelativePath As String
        Dim destFolderRelativePath As String
        If isRelativeToRootDir Then
            srcFolderRelativePath = srcFolderName
            destFolderRelativePath = destFolderName
        Else
            srcFolderRelativePath = srcFolderName.Replace(GetRootDir(srcRootID), "")
            destFolderRelativePath = destFolderName.Replace(GetRootDir(destRootID), "")
        End If

        Dim sLen As String
        Dim sWhereClauseSrc As String
        Dim sIfClause As String

        ' sLen is the old prefix length. For source '\A\B' (4) and destination '\C\B2', the row
        ' '\A\B\x' becomes '\C\B2' + RIGHT('\A\B\x', 6 - 4), which is '\C\B2\x'.
        sLen = srcFolderRelativePath.Length.ToString
        ' '[' is rewritten to '[[]' in the LIKE pattern, so a bracket in a folder name is matched
        ' literally instead of opening a character class. The equality test needs no such change.
        sWhereClauseSrc = " RootID=" & srcRootID & " AND (DirectoryPath LIKE " & SQLQuotes(srcFolderRelativePath & "\%", DBType.DBStringN).Replace("[", "[[]") _
            & " OR DirectoryPath=" & SQLQuotes(srcFolderRelativePath, DBType.DBStringN) & ") "
        sIfClause = "If EXISTS (SELECT DirectoryPath FROM tblFMDirectoriesPermission WHERE " & sWhereClauseSrc & ")"
        ' The prefix is replaced with plain string arithmetic: the new path goes first, and RIGHT
        ' keeps the characters after the old prefix length.
        sIfClause = sIfClause _
            & "UPDATE tblFMDirectoriesPermission SET RootID=" & destRootID _
            & ", DirectoryPath=" & SQLQuotes(destFolderRelativePath, DBType.DBStringN) & "+RIGHT(DirectoryPath,LEN(DirectoryPath)-" & sLen & ")" _
            & " WHERE " & sWhereClauseSrc
        ExecSQLNonQuery(sIfClause, 240, False, "")

        Return True

    End Function

    ''' <summary>
    ''' tblFMDirs version of the move. It first re-parents the moved folder's own row to destDirID,
    ''' then rewrites RootID and the path prefix for the folder and everything below it, as
    ''' folderMove_Database does. The ParentDirID update must come first, because it finds the row
    ''' by the old root and path, which the second UPDATE changes.
    ''' </summary>
    Friend Function folderMove_Database2(ByVal srcRootID As Integer, ByVal srcFolderName As String, ByVal destRootID As Integer, ByVal destFolderName As String, ByVal destDirID As Integer, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef errMsg As String = "") As Boolean
        'Moves (rename) a given folder from a give path to another path.

        Dim srcFolderRelativePath As String
        Dim destFolderRelativePath As String
        If isRelativeToRootDir Then
            srcFolderRelativePath = srcFolderName
            destFolderRelativePath = destFolderName
        Else
            srcFolderRelativePath = srcFolderName.Replace(GetRootDir(srcRootID), "")
            destFolderRelativePath = destFolderName.Replace(GetRootDir(destRootID), "")
        End If

        Dim sLen As String
        Dim sWhereClauseSrc As String
        Dim sIfClause As String

        sLen = srcFolderRelativePath.Length.ToString
        sWhereClauseSrc = " RootID=" & srcRootID & " AND (DirectoryPath LIKE " & SQLQuotes(srcFolderRelativePath & "\%", DBType.DBStringN).Replace("[", "[[]") _
            & " OR DirectoryPath=" & SQLQuotes(srcFolderRelativePath, DBType.DBStringN) & ")"
        sIfClause = "If EXISTS (SELECT DirectoryPath FROM tblFMDirs WHERE " & sWhereClauseSrc & ") BEGIN "
        sIfClause = sIfClause & "UPDATE tblFMDirs SET ParentDirID = " & destDirID & " WHERE RootID=" & srcRootID & " AND DirectoryPath=" & SQLQuotes(srcFolderRelativePath, DBType.DBStringN) & ";"
        sIfClause = sIfClause _
            & "UPDATE tblFMDirs SET RootID=" & destRootID _
            & ", DirectoryPath=" & SQLQuotes(destFolderRelativePath, DBType.DBStringN) & "+RIGHT(DirectoryPath,LEN(DirectoryPath)-" & sLen & ")" _
            & " WHERE " & sWhereClauseSrc & "; END"

        ' True means ExecSQLNonQuery returned more than 0. When the folder is not in tblFMDirs,
        ' the IF skips both updates, and the call is logged and returns False.
        If ExecSQLNonQuery(sIfClause, 240, False, "") > 0 Then
            Return True
        Else
            ModuleLog("Error executing '" & sIfClause & "' after renaming folder '" & srcFolderName & "' to '" & destFolderName & "'", SeverityLvl.ErrorNotify, False, False)
            Return False
        End If


    End Function

    ''' <summary>
    ''' Moves a tblFMDirs subtree by IDs. It reads the source folder's current path and builds the
    ''' new path from the destination parent's path and destFolderName. It then re-parents the
    ''' folder row and rewrites the path prefix and RootID of the folder and its descendants.
    ''' Example: source '\A\B' (length 4), parent '\C' and name 'B' give '\C\B', and '\A\B\x'
    ''' becomes '\C\B\x'.
    ''' </summary>
    Friend Function MoveDir_DB(ByVal srcRootID As Integer, ByVal srcDirID As Integer, ByVal destRootID As Integer, ByVal destDirID As Integer, Optional ByRef errMsg As String = "", Optional ByVal destFolderName As String = "") As Boolean

        Dim srcParentDirectoryPath As String = String.Empty
        Dim srcFolderRelativePath As String = String.Empty
        Dim destParentDirectoryPath As String = String.Empty
        Dim newFolderRelativePath As String
        Dim dt As DataTable = Nothing

        ' LEFT JOIN keeps the source row even when it has no parent, returning NULL for
        ' ParentDirPath.
        Dim sSelect As String = "SELECT D1.DirectoryPath AS ParentDirPath, D.DirectoryPath AS DirectoryPath FROM tblFMDirs D LEFT JOIN tblFMDirs D1 ON D.ParentDirID = D1.DirID WHERE D.DirID = " & srcDirID & ";"
        Dim sSql As String
        If ExecSQLDR(sSelect, dt, 240, False, "") > 0 Then
            srcParentDirectoryPath = NZStr(dt.Rows(0)("ParentDirPath"), "")
            srcFolderRelativePath = NZStr(dt.Rows(0)("DirectoryPath"), "")
        End If

        Dim sSelParendDirPath As String = "SELECT DirectoryPath FROM tblFMDirs WHERE DirID = " & destDirID & ";"
        ' Reads the destination parent's stored path. A parent stored as '' makes the new path '\'
        ' plus the name.
        destParentDirectoryPath = ExecSQLScalar(sSelParendDirPath, 240, False, "")

        newFolderRelativePath = destParentDirectoryPath & "\" & destFolderName

        ' The second update runs only if this re-parent changed a row. An unknown srcDirID
        ' therefore returns False before any path is rewritten.
        sSql = "UPDATE tblFMDirs SET ParentDirID = " & destDirID & " WHERE DirID = " & srcDirID & ";"
        If ExecSQLNonQuery(sSql, 240, False, "") > 0 Then
            ' Uses the same prefix rewrite and bracket escaping as folderMove_Database2, keyed on
            ' the path just read for srcDirID.
            sSql = "UPDATE tblFMDirs SET RootID = " & destRootID & ", DirectoryPath = " & SQLQuotes(newFolderRelativePath, DBType.DBStringN) & " + RIGHT(DirectoryPath, LEN(DirectoryPath) - " & srcFolderRelativePath.Length & ") WHERE RootID = " & srcRootID & " AND (DirectoryPath = " & SQLQuotes(srcFolderRelativePath, DBType.DBStringN) & " OR DirectoryPath LIKE " & SQLQuotes(srcFolderRelativePath & "\%", DBType.DBStringN).Replace("[", "[[]") & ");"
            If ExecSQLNonQuery(sSql, 240, False, "") > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Deletes an empty folder from disk, then from both database forms. Checks run in the order
    ''' exists on disk, permission 2 on the folder itself, empty. A non-empty folder returns
    ''' FolderIsNotEmpty without adding to errMsg.
    ''' </summary>
    Friend Function folderDelete(ByVal RootID As Integer, ByVal DirectoryPath As String, ByVal FolderName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef info As deleteFolderInfo = deleteFolderInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        'Deletes a given folder from a give path from disk and database.

        'Get full path of the parent directory depending on if Directory path is relative to root Directory
        Dim sParentDirFullPath As String
        Dim sFolderPathRelative As String
        If isRelativeToRootDir Then
            sParentDirFullPath = GetRootDir(RootID) & DirectoryPath
            sFolderPathRelative = DirectoryPath
        Else
            sParentDirFullPath = DirectoryPath
            sFolderPathRelative = DirectoryPath.Replace(GetRootDir(RootID), "")
        End If
        Dim sFolderFullPath As String = sParentDirFullPath & "\" & FolderName
        Dim sFolderRelativePath As String = sFolderPathRelative & "\" & FolderName

        ' The full path is logged at debug level before any check.
        ModuleLog(sFolderFullPath, SeverityLvl.DebugInfo, False, False)

        ' Check directory physically exists
        If Not IO.Directory.Exists(sFolderFullPath) Then
            errMsg = errMsg & "The folder you are trying to delete no longer exists."
            info = deleteFolderInfo.FolderDoesNotExistPhysically
            Return False
        End If

        ' Check ACL to determine if current user has permission to delete a folder
        If Not haveDirectoryPermissions2(RootID, sFolderRelativePath, True, 2) Then
            errMsg = errMsg & "You do not have the permission to delete this folder."
            info = deleteFolderInfo.NotEnoughPermission
            Return False
        End If

        'Only delete if directory has no files and folders
        Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(sFolderFullPath)
        ' GetFileSystemInfos counts files and sub-folders alike, so a single file blocks the
        ' delete.
        If di.GetFileSystemInfos.Length > 0 Then
            info = deleteFolderInfo.FolderIsNotEmpty
            Return False
        End If

        'Delete directory first then database record
        Try
            ' Directory.Delete without the recursive flag throws if something appeared in the
            ' folder since the emptiness check. The exception is reported as Undefined.
            IO.Directory.Delete(sFolderFullPath)
            If LogDelete Then LogAction(RootID, sFolderRelativePath, "", "XD", "") 'Log
        Catch ex As Exception
            errMsg = errMsg & ex.Message
            info = deleteFolderInfo.Undefined
            Return False
        End Try

        ' The disk goes first, so if the database step fails the folder is already gone and the
        ' result is ErrorWhenUpdatingDatabase.
        If folderDelete_Database(RootID, sFolderRelativePath, True, , errMsg) Then
            info = deleteFolderInfo.Success
            Return True
        Else
            info = deleteFolderInfo.ErrorWhenUpdatingDatabase
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same checks and order as folderDelete, but the database step is folderDelete_Database2,
    ''' which touches tblFMDirs only.
    ''' </summary>
    Friend Function folderDelete2(ByVal RootID As Integer, ByVal DirectoryPath As String, ByVal FolderName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef info As deleteFolderInfo = deleteFolderInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        'Deletes a given folder from a give path from disk and database.

        'Get full path of the parent directory depending on if Directory path is relative to root Directory
        Dim sParentDirFullPath As String
        Dim sFolderPathRelative As String
        If isRelativeToRootDir Then
            sParentDirFullPath = GetRootDir(RootID) & DirectoryPath
            sFolderPathRelative = DirectoryPath
        Else
            sParentDirFullPath = DirectoryPath
            sFolderPathRelative = DirectoryPath.Replace(GetRootDir(RootID), "")
        End If
        Dim sFolderFullPath As String = sParentDirFullPath & "\" & FolderName
        Dim sFolderRelativePath As String = sFolderPathRelative & "\" & FolderName

        ModuleLog(sFolderFullPath, SeverityLvl.DebugInfo, False, False)

        ' Check directory physically exists
        If Not IO.Directory.Exists(sFolderFullPath) Then
            errMsg = errMsg & "The folder you are trying to delete no longer exists."
            info = deleteFolderInfo.FolderDoesNotExistPhysically
            Return False
        End If

        ' Check ACL to determine if current user has permission to delete a folder
        If Not haveDirectoryPermissions2(RootID, sFolderRelativePath, True, 2) Then
            errMsg = errMsg & "You do not have the permission to delete this folder."
            info = deleteFolderInfo.NotEnoughPermission
            Return False
        End If

        'Only delete if directory has no files and folders
        Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(sFolderFullPath)
        If di.GetFileSystemInfos.Length > 0 Then
            info = deleteFolderInfo.FolderIsNotEmpty
            Return False
        End If

        'Delete directory first then database record
        Try
            IO.Directory.Delete(sFolderFullPath)
            If LogDelete Then LogAction(RootID, sFolderRelativePath, "", "XD", "") 'Log
        Catch ex As Exception
            errMsg = errMsg & ex.Message
            info = deleteFolderInfo.Undefined
            Return False
        End Try

        If folderDelete_Database2(RootID, sFolderRelativePath, True, , errMsg) Then
            info = deleteFolderInfo.Success
            Return True
        Else
            info = deleteFolderInfo.ErrorWhenUpdatingDatabase
            Return False
        End If

    End Function

    ''' <summary>
    ''' Deletes the exact path's rows from tblFMDirectoriesPermission, then calls
    ''' folderDelete_Database2 for tblFMDirs. Both outcomes are ignored; it sets Success and returns
    ''' True in every case.
    ''' </summary>
    Friend Function folderDelete_Database(ByVal RootID As Integer, ByVal FolderPath As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef info As deleteFolderDBInfo = deleteFolderDBInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        'Deletes a folder from database only
        Dim sFolderPathRelative As String
        If isRelativeToRootDir Then
            sFolderPathRelative = FolderPath
        Else
            sFolderPathRelative = FolderPath.Replace(GetRootDir(RootID), "")
        End If
        Dim sDB As String = "DELETE FROM tblFMDirectoriesPermission WHERE RootID=" _
            & RootID & " AND DirectoryPath=" _
            & SQLQuotes(sFolderPathRelative, DBType.DBStringN) 'Note, in this delete, it will not delete traversed children permissions
        ExecSQLNonQuery(sDB, 240, False, "")
        folderDelete_Database2(RootID, sFolderPathRelative, True)
        info = deleteFolderDBInfo.Success
        Return True
    End Function

    ''' <summary>
    ''' Deletes only the tblFMDirs row with the exact path. A path that is not there counts as
    ''' Success, so a second delete of the same path also succeeds. A DELETE that changes no rows
    ''' although the count found one is logged and reported as Undefined.
    ''' </summary>
    Friend Function folderDelete_Database2(ByVal RootID As Integer, ByVal FolderPath As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef info As deleteFolderDBInfo = deleteFolderDBInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        'Deletes a folder from database only
        Dim sFolderPathRelative As String
        If isRelativeToRootDir Then
            sFolderPathRelative = FolderPath
        Else
            sFolderPathRelative = FolderPath.Replace(GetRootDir(RootID), "")
        End If

        Dim existDir As Integer = NZInt(ExecSQLScalar("SELECT COUNT(DirID) FROM tblFMDirs WHERE RootID = " & RootID & " AND DirectoryPath = " & SQLQuotes(sFolderPathRelative, DBType.DBStringN) & ";", 240, False, ""), 0)

        If existDir > 0 Then

            Dim sDB As String = "DELETE FROM tblFMDirs WHERE RootID=" _
                & RootID & " AND DirectoryPath=" _
                & SQLQuotes(sFolderPathRelative, DBType.DBStringN) 'Note, in this delete, it will not delete traversed children permissions
            If ExecSQLNonQuery(sDB, 240, False, "") > 0 Then
                info = deleteFolderDBInfo.Success
                Return True
            Else
                info = deleteFolderDBInfo.Undefined
                ModuleLog("Error executing '" & sDB & "' after deleting folder '" & FolderPath & "'", SeverityLvl.ErrorNotify, False, False)
                Return False
            End If
        Else
            info = deleteFolderDBInfo.Success
            Return True
        End If

    End Function

    ''' <summary>
    ''' Deletes one tblFMDirs record by ID. The path is read only to name the folder in the failure
    ''' log.
    ''' </summary>
    Friend Function DeleteDir_DB(ByVal RootID As Integer, ByVal DirID As Integer, Optional ByRef info As deleteFolderDBInfo = deleteFolderDBInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean

        Dim sFolderPathRelative As String = String.Empty
        Dim sDB As String
        sFolderPathRelative = ExecSQLScalar("SELECT DirectoryPath FROM tblFMDirs WHERE DirID = " & DirID, 240, False, "")
        ' The leading backslash is removed first because Path.Combine returns the second argument
        ' unchanged when it is rooted. Combine('D:\S', 'A\B') gives 'D:\S\A\B', whereas '\A\B'
        ' would give '\A\B'.
        Dim FolderPath As String = System.IO.Path.Combine(GetRootDir(RootID), RemoveFirstChar(sFolderPathRelative))
        sDB = "DELETE FROM tblFMDirs WHERE DirID = " & DirID
        If ExecSQLNonQuery(sDB, 240, False, "") > 0 Then
            info = deleteFolderDBInfo.Success
            Return True
        Else
            info = deleteFolderDBInfo.Undefined
            ModuleLog("Error executing '" & sDB & "' after deleting folder '" & FolderPath & "'", SeverityLvl.ErrorNotify, False, False)
            Return False
        End If

    End Function


    ' FILE FUNCTIONS

    Friend Function fileExists(ByVal RootID As Integer, ByVal path As String, Optional ByVal isRelativeToRootDir As Boolean = True) As Boolean

        ' For relative paths, the first character is dropped whenever the path contains any
        ' backslash, so the path must start with one, for the Path.Combine reason described at
        ' DeleteDir_DB. '\A\x.txt' becomes 'A\x.txt' and resolves under the root.
        If isRelativeToRootDir Then
            If Not String.IsNullOrEmpty(path) And path.Contains("\") Then
                path = Microsoft.VisualBasic.Right(path, path.Length - 1)
            End If
            Return System.IO.File.Exists(System.IO.Path.Combine(GetRootDir(RootID), path))
        Else
            Return System.IO.File.Exists(path)
        End If

    End Function

    ''' <summary>
    ''' Moves or renames a file on disk only; no database rows are kept for files here. A rename
    ''' inside one folder needs permission 2 or 3 on that folder. Moving elsewhere needs permission
    ''' 2 on both the source and destination folders. A successful move is logged as MF under the
    ''' destination.
    ''' </summary>
    Friend Function fileMove(ByVal srcRootID As Integer, ByVal srcDirectoryPath As String, ByVal srcFileName As String, ByVal destRootID As Integer, ByVal destDirectoryPath As String, ByVal destFileName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef info As moveFileInfo = moveFileInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        'Moves (rename) a given file from a give path to another path.

        'If folder name contains invalid characters return false
        If destFileName.IndexOfAny("\/:*?""<>|") >= 0 Then
            errMsg = "A file name cannot contain any of the following characters: \/:*?" & Chr(34) & "<>|"
            info = moveFileInfo.InvalidCharacters
            Return False
        End If

        Dim srcDirectoryPathFullPath As String
        Dim destDirectoryPathFullPath As String
        Dim srcFileFullPath As String
        Dim destFileFullPath As String

        Dim srcDirectoryPathRelative As String
        Dim destDirectoryPathRelative As String

        If isRelativeToRootDir Then
            srcDirectoryPathFullPath = GetRootDir(srcRootID) & srcDirectoryPath
            srcDirectoryPathRelative = srcDirectoryPath
            destDirectoryPathFullPath = GetRootDir(destRootID) & destDirectoryPath
            destDirectoryPathRelative = destDirectoryPath
        Else
            srcDirectoryPathFullPath = srcDirectoryPath
            srcDirectoryPathRelative = srcDirectoryPath.Replace(GetRootDir(srcRootID), "")
            destDirectoryPathFullPath = destDirectoryPath
            destDirectoryPathRelative = destDirectoryPath.Replace(GetRootDir(destRootID), "")
        End If
        srcFileFullPath = srcDirectoryPathFullPath & "\" & srcFileName
        destFileFullPath = destDirectoryPathFullPath & "\" & destFileName


        'Check source directory, destination directory and permissions for old and new file location before moving file
        If Not IO.File.Exists(srcFileFullPath) Then
            errMsg = errMsg & "The file you are trying to move does not exist."
            info = moveFileInfo.SourceFileDoesNotExist
            Return False
        End If
        If IO.File.Exists(destFileFullPath) Then
            errMsg = errMsg & "The destination file exist."
            info = moveFileInfo.DestinationFileExists
            Return False
        End If
        If Not IO.Directory.Exists(destDirectoryPathFullPath) Then
            errMsg = errMsg & "The destination folder does not exist."
            info = moveFileInfo.DestinationDirDoesNotExist
            Return False
        End If

        ' Same-folder test as in folderMove: the same root and a case-insensitively equal relative
        ' folder path.
        If srcRootID = destRootID And StrComp(srcDirectoryPathRelative, destDirectoryPathRelative, CompareMethod.Text) = 0 Then 'Check if source directory is the same at destination directory (renaming)
            ' With two Nots joined by And, the rename is refused only when the user has neither
            ' permission 2 nor permission 3.
            If Not haveDirectoryPermissions2(srcRootID, srcDirectoryPathRelative, True, 2) And Not haveDirectoryPermissions2(srcRootID, srcDirectoryPathRelative, True, 3) Then
                errMsg = errMsg & "You do not have permission on the current file to rename it."
                info = moveFileInfo.NoPermissionToSourceFile
                Return False
            End If
        Else
            If Not haveDirectoryPermissions2(srcRootID, srcDirectoryPathRelative, True, 2) Then
                errMsg = errMsg & "You do not have permission on the current file to move it."
                info = moveFileInfo.NoPermissionToSourceFile
                Return False
            End If
            If Not haveDirectoryPermissions2(destRootID, destDirectoryPathRelative, True, 2) Then
                errMsg = errMsg & "You do not have permission in the destination folder to move this file there."
                info = moveFileInfo.NoPermissionToDestinationDir
                Return False
            End If
        End If

        'Move physical file
        Try
            ' Unlike Directory.Move, File.Move can move between volumes, so a file can go to a
            ' root on another drive.
            System.IO.File.Move(srcFileFullPath, destFileFullPath)
            If LogMoveOrRename Then LogAction(destRootID, destDirectoryPathRelative, destFileName, "MF", "From: " & srcFileFullPath) 'Log
            info = moveFileInfo.Success
            Return True
        Catch ex As Exception
            errMsg = errMsg & ex.Message
            info = moveFileInfo.Undefined
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same checks, order and permission rules as fileMove.
    ''' </summary>
    Friend Function fileMove2(ByVal srcRootID As Integer, ByVal srcDirectoryPath As String, ByVal srcFileName As String, ByVal destRootID As Integer, ByVal destDirectoryPath As String, ByVal destFileName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef info As moveFileInfo = moveFileInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        'Moves (rename) a given file from a give path to another path.

        'If folder name contains invalid characters return false
        If destFileName.IndexOfAny("\/:*?""<>|") >= 0 Then
            errMsg = "A file name cannot contain any of the following characters: \/:*?" & Chr(34) & "<>|"
            info = moveFileInfo.InvalidCharacters
            Return False
        End If

        Dim srcDirectoryPathFullPath As String
        Dim destDirectoryPathFullPath As String
        Dim srcFileFullPath As String
        Dim destFileFullPath As String

        Dim srcDirectoryPathRelative As String
        Dim destDirectoryPathRelative As String

        If isRelativeToRootDir Then
            srcDirectoryPathFullPath = GetRootDir(srcRootID) & srcDirectoryPath
            srcDirectoryPathRelative = srcDirectoryPath
            destDirectoryPathFullPath = GetRootDir(destRootID) & destDirectoryPath
            destDirectoryPathRelative = destDirectoryPath
        Else
            srcDirectoryPathFullPath = srcDirectoryPath
            srcDirectoryPathRelative = srcDirectoryPath.Replace(GetRootDir(srcRootID), "")
            destDirectoryPathFullPath = destDirectoryPath
            destDirectoryPathRelative = destDirectoryPath.Replace(GetRootDir(destRootID), "")
        End If
        srcFileFullPath = srcDirectoryPathFullPath & "\" & srcFileName
        destFileFullPath = destDirectoryPathFullPath & "\" & destFileName


        'Check source directory, destination directory and permissions for old and new file location before moving file
        If Not IO.File.Exists(srcFileFullPath) Then
            errMsg = errMsg & "The file you are trying to move does not exist."
            info = moveFileInfo.SourceFileDoesNotExist
            Return False
        End If
        If IO.File.Exists(destFileFullPath) Then
            errMsg = errMsg & "The destination file exist."
            info = moveFileInfo.DestinationFileExists
            Return False
        End If
        If Not IO.Directory.Exists(destDirectoryPathFullPath) Then
            errMsg = errMsg & "The destination folder does not exist."
            info = moveFileInfo.DestinationDirDoesNotExist
            Return False
        End If

        If srcRootID = destRootID And StrComp(srcDirectoryPathRelative, destDirectoryPathRelative, CompareMethod.Text) = 0 Then 'Check if source directory is the same at destination directory (renaming)
            If Not haveDirectoryPermissions2(srcRootID, srcDirectoryPathRelative, True, 2) And Not haveDirectoryPermissions2(srcRootID, srcDirectoryPathRelative, True, 3) Then
                errMsg = errMsg & "You do not have permission on the current file to rename it."
                info = moveFileInfo.NoPermissionToSourceFile
                Return False
            End If
        Else
            If Not haveDirectoryPermissions2(srcRootID, srcDirectoryPathRelative, True, 2) Then
                errMsg = errMsg & "You do not have permission on the current file to move it."
                info = moveFileInfo.NoPermissionToSourceFile
                Return False
            End If
            If Not haveDirectoryPermissions2(destRootID, destDirectoryPathRelative, True, 2) Then
                errMsg = errMsg & "You do not have permission in the destination folder to move this file there."
                info = moveFileInfo.NoPermissionToDestinationDir
                Return False
            End If
        End If

        'Move physical file
        Try
            System.IO.File.Move(srcFileFullPath, destFileFullPath)
            If LogMoveOrRename Then LogAction(destRootID, destDirectoryPathRelative, destFileName, "MF", "From: " & srcFileFullPath) 'Log
            info = moveFileInfo.Success
            Return True
        Catch ex As Exception
            errMsg = errMsg & ex.Message
            info = moveFileInfo.Undefined
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes a file after checking that its folder and the file exist and that the user has
    ''' permission 2 on the folder. A success is logged as XF with the relative folder path.
    ''' </summary>
    Friend Function fileDelete(ByVal RootID As Integer, ByVal DirectoryPath As String, ByVal FileName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef info As deleteFileInfo = deleteFileInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        'Deletes a file from a directory

        'Get full path of the file's directory depending on if Directory path is relative to root Directory
        Dim sParentDirFullPath As String
        Dim sFolderPathRelative As String
        If isRelativeToRootDir Then
            sParentDirFullPath = GetRootDir(RootID) & DirectoryPath
            sFolderPathRelative = DirectoryPath
        Else
            sParentDirFullPath = DirectoryPath
            sFolderPathRelative = DirectoryPath.Replace(GetRootDir(RootID), "")
        End If
        Dim sFileFullPath As String = sParentDirFullPath & "\" & FileName

        ' Check folder of file physically exists
        If Not IO.Directory.Exists(sParentDirFullPath) Then
            errMsg = errMsg & "The folder of the file you are trying to delete nolonger exists."
            info = deleteFileInfo.ParentDirDoesNotExist
            Return False
        End If

        ' Check file physically exists
        If Not IO.File.Exists(sFileFullPath) Then
            errMsg = errMsg & "The file you are trying to delete no longer exists."
            info = deleteFileInfo.FileDoesNotExist
            Return False
        End If

        ' Check have permissions to delete file
        If Not haveDirectoryPermissions2(RootID, DirectoryPath, isRelativeToRootDir, 2) Then
            errMsg = errMsg & "You do not have permission to delete this file."
            info = deleteFileInfo.NotEnoughPermission
            Return False
        End If

        'Delete file from disk
        Try
            ' File.Delete is inside the Try, so file-system errors such as access denied or a
            ' locked file return Undefined with the exception message.
            System.IO.File.Delete(sFileFullPath)
            If LogDelete Then LogAction(RootID, sFolderPathRelative, FileName, "XF", "") 'Log
            info = deleteFileInfo.Success
            Return True
        Catch ex As Exception
            errMsg = errMsg & ex.Message
            info = deleteFileInfo.Undefined
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Same steps as fileDelete.
    ''' </summary>
    Friend Function fileDelete2(ByVal RootID As Integer, ByVal DirectoryPath As String, ByVal FileName As String, Optional ByVal isRelativeToRootDir As Boolean = True, Optional ByRef info As deleteFileInfo = deleteFileInfo.Undefined, Optional ByRef errMsg As String = "") As Boolean
        'Deletes a file from a directory

        'Get full path of the file's directory depending on if Directory path is relative to root Directory
        Dim sParentDirFullPath As String
        Dim sFolderPathRelative As String
        If isRelativeToRootDir Then
            sParentDirFullPath = GetRootDir(RootID) & DirectoryPath
            sFolderPathRelative = DirectoryPath
        Else
            sParentDirFullPath = DirectoryPath
            sFolderPathRelative = DirectoryPath.Replace(GetRootDir(RootID), "")
        End If
        Dim sFileFullPath As String = sParentDirFullPath & "\" & FileName

        ' Check folder of file physically exists
        If Not IO.Directory.Exists(sParentDirFullPath) Then
            errMsg = errMsg & "The folder of the file you are trying to delete nolonger exists."
            info = deleteFileInfo.ParentDirDoesNotExist
            Return False
        End If

        ' Check file physically exists
        If Not IO.File.Exists(sFileFullPath) Then
            errMsg = errMsg & "The file you are trying to delete no longer exists."
            info = deleteFileInfo.FileDoesNotExist
            Return False
        End If

        ' Check have permissions to delete file
        If Not haveDirectoryPermissions2(RootID, DirectoryPath, isRelativeToRootDir, 2) Then
            errMsg = errMsg & "You do not have permission to delete this file."
            info = deleteFileInfo.NotEnoughPermission
            Return False
        End If

        'Delete file from disk
        Try
            System.IO.File.Delete(sFileFullPath)
            If LogDelete Then LogAction(RootID, sFolderPathRelative, FileName, "XF", "") 'Log
            info = deleteFileInfo.Success
            Return True
        Catch ex As Exception
            errMsg = errMsg & ex.Message
            info = deleteFileInfo.Undefined
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the file's length in bytes. Any failure, such as a missing file, is logged, and the
    ''' function returns the Long default of 0.
    ''' </summary>
    Friend Function GenFileSize(ByVal FilePath As String) As Long
        Try
            Dim fi As New System.IO.FileInfo(FilePath)
            GenFileSize = fi.Length
            fi = Nothing
        Catch ex As Exception
            ' Err is still set from the caught exception, so its number and description describe
            ' the failure.
            ModuleLog("Error " & Err.Number & " occurred in Function modFMCore.GenFileSize():" & vbCrLf & Err.Description, SeverityLvl.ErrorNotify, False, False)
        End Try
    End Function

    ''' <summary>
    ''' Drops the first character, so '\A' becomes 'A'. An empty string makes Substring throw,
    ''' because start index 1 is past its end.
    ''' </summary>
    Friend Function RemoveFirstChar(ByVal FilePath As String) As String

        RemoveFirstChar = FilePath.Substring(1, FilePath.Length - 1)

    End Function

    ''' <summary>
    ''' Rebuilds tblFMDirectoriesPermission for a whole root, starting at the root path '' and
    ''' walking every sub-folder.
    ''' </summary>
    Friend Sub ResynchAllDirectories(ByVal RootID As Integer, ByRef ErrMsg As String)

        UpdateFolderBC(RootID, "", True, ErrMsg)

    End Sub

    ''' <summary>
    ''' Mark and sweep over tblFMDirectoriesPermission. With UpdateSubFolders, every row at or below
    ''' the path is marked BatchID = 1. The walk then updates each folder it visits with BatchID = 0
    ''' or inserts rows, and the final DELETE removes rows still marked, which are paths not found
    ''' on disk. Rights come from NTFS ACLs when UseFileSystemACL is 1, otherwise from the table's
    ''' own values.
    ''' </summary>
    Private Sub UpdateFolderBC(ByVal RootID As Integer, ByVal DirPathFrRoot As String, ByVal UpdateSubFolders As Boolean, ByRef ErrMsg As String)

        Dim sRootPath As String = GetRootDir(RootID)
        ' This Admin Target is added to every folder's rights in the ACL walk, and it fills empty
        ' Targets in the database walk.
        Dim s_AdminTgt As String = ExecSQLScalar("SELECT Description FROM tblFMLookup WHERE LookupCat=N'AppSettings' AND LookupKey=N'Admin'", 240, False, "")
        If UpdateSubFolders Then
            ' For the root path '', the LIKE pattern is '\%', which covers every sub-folder row of
            ' the root; the equality test covers the root row itself.
            ExecSQLNonQuery("UPDATE tblFMDirectoriesPermission SET BatchID=1 WHERE RootID=" _
                & RootID & " AND (DirectoryPath=" & SQLQuotes(DirPathFrRoot, DBType.DBStringN) _
                & " OR DirectoryPath LIKE " & SQLQuotes(DirPathFrRoot & "\%", DBType.DBStringN) _
                & ")", 240, False, "")
        End If
        ' The switch is read as an integer, and any value other than 1 selects the database-driven
        ' sync.
        If NZInt(ExecSQLScalar("SELECT Description FROM tblFMLookup WHERE LookupCat=N'AppSettings' AND LookupKey=N'UseFileSystemACL'", 240, False, ""), 0) = 1 Then
            ' A fresh name cache is made for each ACL walk and dropped when it ends;
            ' IsBCGroupOrUser needs it to be non-Nothing.
            HT_BCSecGroupsOrUsers = New Hashtable
            _UpdateFolderBC_ACL(RootID, sRootPath, DirPathFrRoot, UpdateSubFolders, s_AdminTgt)
            HT_BCSecGroupsOrUsers = Nothing
        Else
            _UpdateFolderBC_FrDB(RootID, sRootPath, DirPathFrRoot, UpdateSubFolders, s_AdminTgt)
        End If
        ' The sweep runs only for a subtree resync, so a single-folder update never deletes rows.
        If UpdateSubFolders Then
            ExecSQLNonQuery("DELETE FROM tblFMDirectoriesPermission WHERE RootID=" _
                & RootID & " AND BatchID=1", 240, False, "")
        End If

    End Sub

    ''' <summary>
    ''' Database-driven sync for one folder, then its sub-folders on disk. For permissions 1 to 4,
    ''' an existing row keeps its Target unless that is empty or NULL, in which case the Admin
    ''' Target is used, and its BatchID is cleared. A missing row is inserted with the Admin Target
    ''' at the root, and with the parent's Target for the same permission below it. Permission 5 is
    ''' not touched.
    ''' </summary>
    Private Sub _UpdateFolderBC_FrDB(ByVal RootID As Integer, ByVal RootDir As String, ByVal DirPathFrRoot As String, ByVal UpdateSubFolders As Boolean, ByVal _AdminTgt As String)
        On Error GoTo L0

        Dim sAdmin As String = SQLQuotes(_AdminTgt, DBType.DBStringN)
        Dim sSQL As String = ""
        Dim sSelfRootDirPath As String = "RootID=" & RootID & " AND DirectoryPath=" & SQLQuotes(DirPathFrRoot, DBType.DBStringN)

        ' An empty path is the root, which has no parent to inherit from, so missing rows are
        ' created with the Admin Target.
        If Len(DirPathFrRoot) = 0 Then
            'Processing Root Directory
            sSQL = "IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=1))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=CASE WHEN LEN(ISNULL(Target, ''))=0 THEN " & sAdmin & " ELSE Target END, BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=1 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) VALUES (" & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 1, " & sAdmin & ") END;" _
            & " IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=2))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=CASE WHEN LEN(ISNULL(Target, ''))=0 THEN " & sAdmin & " ELSE Target END, BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=2 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) VALUES (" & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 2, " & sAdmin & ") END;" _
            & " IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=3))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=CASE WHEN LEN(ISNULL(Target, ''))=0 THEN " & sAdmin & " ELSE Target END, BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=3 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) VALUES (" & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 3, " & sAdmin & ") END;" _
            & " IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=4))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=CASE WHEN LEN(ISNULL(Target, ''))=0 THEN " & sAdmin & " ELSE Target END, BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=4 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) VALUES (" & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 4, " & sAdmin & ") END;"
        Else
            'Processing sub Directory
            Dim iPos As Integer = InStrRev(DirPathFrRoot, "\")
            Dim sParentDirPath As String
            ' Finds the parent path. '\A\B' has its last backslash at 3 and gives '\A'; '\A' has
            ' it at 1 and gives '' (the root).
            If iPos > 1 Then
                sParentDirPath = Mid(DirPathFrRoot, 1, iPos - 1)
            Else
                sParentDirPath = ""
            End If
            ' A sub-folder's INSERT copies from the parent row with INSERT ... SELECT. If the
            ' parent has no row for that permission, nothing is inserted.
            Dim sParentRootDirPath As String = "RootID=" & RootID & " AND DirectoryPath=" & SQLQuotes(sParentDirPath, DBType.DBStringN)
            'NOTE: To avoid confusion, query uses correlated scope instead of JOIN statement
            sSQL = "IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=1))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=CASE WHEN LEN(ISNULL(Target, ''))=0 THEN " & sAdmin & " ELSE Target END, BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=1 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) SELECT " & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 1, Target FROM tblFMDirectoriesPermission WHERE " & sParentRootDirPath & " AND Permission=1 END;" _
            & " IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=2))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=CASE WHEN LEN(ISNULL(Target, ''))=0 THEN " & sAdmin & " ELSE Target END, BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=2 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) SELECT " & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 2, Target FROM tblFMDirectoriesPermission WHERE " & sParentRootDirPath & " AND Permission=2 END;" _
            & " IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=3))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=CASE WHEN LEN(ISNULL(Target, ''))=0 THEN " & sAdmin & " ELSE Target END, BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=3 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) SELECT " & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 3, Target FROM tblFMDirectoriesPermission WHERE " & sParentRootDirPath & " AND Permission=3 END;" _
            & " IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=4))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=CASE WHEN LEN(ISNULL(Target, ''))=0 THEN " & sAdmin & " ELSE Target END, BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=4 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) SELECT " & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 4, Target FROM tblFMDirectoriesPermission WHERE " & sParentRootDirPath & " AND Permission=4 END;"

        End If
        ' The four upserts go to the database in one batch per folder.
        ExecSQLNonQuery(sSQL, 240, False, "")

        'Now go to child folders if specified
        If UpdateSubFolders Then
            ' Children are visited after the parent's SQL has run, so a newly inserted child row
            ' can copy the Target just written for its parent. Each recursive call has its own On
            ' Error handler, so an error in one sub-folder is logged there and its siblings still
            ' run.
            Dim diRoot As New System.IO.DirectoryInfo(RootDir & DirPathFrRoot)
            For Each di As System.IO.DirectoryInfo In diRoot.GetDirectories()
                _UpdateFolderBC_FrDB(RootID, RootDir, DirPathFrRoot & "\" & di.Name, True, _AdminTgt)
            Next
        End If

        Exit Sub
L0:
        ' An error in this call, such as an unreadable folder, is logged and ends the call, so
        ' sub-folders not yet visited from here are skipped.
        ModuleLog("_UpdateFolderBC_FrDB Err " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify, False, False)

    End Sub

    ''' <summary>
    ''' ACL-driven sync for one folder. Allow rules become four lists of '{name};' entries, one per
    ''' permission 1 to 4, and deny rules then remove names. The Admin Target is added, and the four
    ''' lists replace the folder's Targets outright before the walk recurses into sub-folders. Only
    ''' identities known in tblSecGroups or tblSecLogins are used.
    ''' </summary>
    Private Sub _UpdateFolderBC_ACL(ByVal RootID As Integer, ByVal RootDir As String, ByVal DirPathFrRoot As String, ByVal UpdateSubFolders As Boolean, ByVal _AdminTgt As String)
        On Error GoTo L0

        ' GetAccessControl asks only for the Access section, the discretionary rules, which is all
        ' the two passes below read.
        Dim dSecurity As System.Security.AccessControl.DirectorySecurity = System.IO.Directory.GetAccessControl(RootDir & DirPathFrRoot, System.Security.AccessControl.AccessControlSections.Access)
        ' Both explicit and inherited rules are read, with identities translated to NTAccount
        ' names such as DOMAIN\name.
        Dim colRules As System.Security.AccessControl.AuthorizationRuleCollection = dSecurity.GetAccessRules(True, True, GetType(System.Security.Principal.NTAccount))

        Dim sAllow_cFMReadSecurity As String = ""
        Dim sAllow_cFMEdit As String = ""
        Dim sAllow_cFMAddOnly As String = ""
        Dim sAllow_cFMReadOnly As String = ""

        ' Allow pass. A rule with ChangePermissions grants all four lists. Write or append
        ' together with a delete right grants edit, add-only and read-only. Write or append alone
        ' grants add-only and read-only, and read data alone grants read-only. Example: Allow
        ' Modify for DOMAIN\Staff carries WriteData and Delete, so '{Staff};' goes into lists 2, 3
        ' and 4.
        For Each rule As System.Security.AccessControl.FileSystemAccessRule In colRules
            Dim nameOnly As String = Nothing
            ' Both conditions are evaluated because And does not short-circuit, so every rule's
            ' identity goes through the name lookup.
            If IsBCGroupOrUser(rule.IdentityReference.Value, nameOnly) And rule.AccessControlType = System.Security.AccessControl.AccessControlType.Allow Then
                ' Wrapping the name in braces and a semicolon keeps entries distinct in the
                ' substring tests of AddSGU and Replace, so '{Ann};' is not found inside
                ' '{Joanne};'.
                nameOnly = "{" & nameOnly & "};"
                If (rule.FileSystemRights And System.Security.AccessControl.FileSystemRights.ChangePermissions) <> 0 Then
                    AddSGU(nameOnly, sAllow_cFMReadSecurity)
                    AddSGU(nameOnly, sAllow_cFMEdit)
                    AddSGU(nameOnly, sAllow_cFMAddOnly)
                    AddSGU(nameOnly, sAllow_cFMReadOnly)
                ElseIf (rule.FileSystemRights And (System.Security.AccessControl.FileSystemRights.WriteData Or System.Security.AccessControl.FileSystemRights.AppendData)) <> 0 Then
                    If (rule.FileSystemRights And (System.Security.AccessControl.FileSystemRights.DeleteSubdirectoriesAndFiles Or System.Security.AccessControl.FileSystemRights.Delete)) <> 0 Then
                        AddSGU(nameOnly, sAllow_cFMEdit)
                        AddSGU(nameOnly, sAllow_cFMAddOnly)
                        AddSGU(nameOnly, sAllow_cFMReadOnly)
                    Else
                        AddSGU(nameOnly, sAllow_cFMAddOnly)
                        AddSGU(nameOnly, sAllow_cFMReadOnly)
                    End If
                ElseIf (rule.FileSystemRights And System.Security.AccessControl.FileSystemRights.ReadData) <> 0 Then
                    AddSGU(nameOnly, sAllow_cFMReadOnly)
                End If
            End If
        Next

        ' The deny pass runs after all allows, so a deny wins over an allow in the lists it
        ' touches. Branches are tested in order, so a deny with ChangePermissions strips only the
        ' security list, even if it also denies reading. Example: Deny Write for Staff has
        ' WriteData but no delete right, so '{Staff};' leaves lists 2 and 3 and stays in
        ' read-only.
        For Each rule As System.Security.AccessControl.FileSystemAccessRule In colRules
            Dim nameOnly As String = Nothing
            If IsBCGroupOrUser(rule.IdentityReference.Value, nameOnly) And rule.AccessControlType = System.Security.AccessControl.AccessControlType.Deny Then
                nameOnly = "{" & nameOnly & "};"
                If (rule.FileSystemRights And System.Security.AccessControl.FileSystemRights.ChangePermissions) <> 0 Then
                    sAllow_cFMReadSecurity = Replace(sAllow_cFMReadSecurity, nameOnly, "")
                ElseIf (rule.FileSystemRights And (System.Security.AccessControl.FileSystemRights.DeleteSubdirectoriesAndFiles Or System.Security.AccessControl.FileSystemRights.Delete)) <> 0 Then
                    sAllow_cFMEdit = Replace(sAllow_cFMEdit, nameOnly, "")
                ElseIf (rule.FileSystemRights And (System.Security.AccessControl.FileSystemRights.WriteData Or System.Security.AccessControl.FileSystemRights.AppendData)) <> 0 Then
                    sAllow_cFMEdit = Replace(sAllow_cFMEdit, nameOnly, "")
                    sAllow_cFMAddOnly = Replace(sAllow_cFMAddOnly, nameOnly, "")
                ElseIf (rule.FileSystemRights And System.Security.AccessControl.FileSystemRights.ReadData) <> 0 Then
                    sAllow_cFMReadSecurity = Replace(sAllow_cFMReadSecurity, nameOnly, "")
                    sAllow_cFMEdit = Replace(sAllow_cFMEdit, nameOnly, "")
                    sAllow_cFMAddOnly = Replace(sAllow_cFMAddOnly, nameOnly, "")
                    sAllow_cFMReadOnly = Replace(sAllow_cFMReadOnly, nameOnly, "")
                End If
            End If
        Next

        ' The Admin Target is appended after the deny pass, so no deny rule removes it.
        AddSGU(_AdminTgt, sAllow_cFMReadSecurity)
        AddSGU(_AdminTgt, sAllow_cFMEdit)
        AddSGU(_AdminTgt, sAllow_cFMAddOnly)
        AddSGU(_AdminTgt, sAllow_cFMReadOnly)

        ' The lists are quoted only now, after all substring tests on the raw text are done.
        sAllow_cFMReadSecurity = SQLQuotes(sAllow_cFMReadSecurity, DBType.DBStringN)
        sAllow_cFMEdit = SQLQuotes(sAllow_cFMEdit, DBType.DBStringN)
        sAllow_cFMAddOnly = SQLQuotes(sAllow_cFMAddOnly, DBType.DBStringN)
        sAllow_cFMReadOnly = SQLQuotes(sAllow_cFMReadOnly, DBType.DBStringN)

        Dim sSelfRootDirPath As String = "RootID=" & RootID & " AND DirectoryPath=" & SQLQuotes(DirPathFrRoot, DBType.DBStringN)
        ModuleLog("_UpdateFolderBC_ACL " & sSelfRootDirPath & vbCrLf _
            & sAllow_cFMReadSecurity & vbCrLf _
            & sAllow_cFMEdit & vbCrLf _
            & sAllow_cFMAddOnly & vbCrLf _
            & sAllow_cFMReadOnly, SeverityLvl.ErrorNotify, False, False)
        ' Unlike the database-driven sync, existing Targets are overwritten with the ACL lists.
        ' BatchID is cleared so the sweep in UpdateFolderBC keeps these rows.
        Dim sSQL As String = "IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=1))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=" & sAllow_cFMReadSecurity & ", BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=1 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) VALUES (" & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 1, " & sAllow_cFMReadSecurity & ") END;" _
            & " IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=2))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=" & sAllow_cFMEdit & ", BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=2 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) VALUES (" & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 2, " & sAllow_cFMEdit & ") END;" _
            & " IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=3))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=" & sAllow_cFMAddOnly & ", BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=3 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) VALUES (" & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 3, " & sAllow_cFMAddOnly & ") END;" _
            & " IF (EXISTS (SELECT TOP 1 RootID FROM tblFMDirectoriesPermission WHERE " & sSelfRootDirPath & " AND Permission=4))" _
            & " BEGIN UPDATE tblFMDirectoriesPermission SET Target=" & sAllow_cFMReadOnly & ", BatchID=0 WHERE " & sSelfRootDirPath & " AND Permission=4 END" _
            & " ELSE BEGIN INSERT INTO tblFMDirectoriesPermission (RootID, DirectoryPath, Permission, Target) VALUES (" & RootID & ", " & SQLQuotes(DirPathFrRoot, DBType.DBStringN) & ", 4, " & sAllow_cFMReadOnly & ") END;"
        ExecSQLNonQuery(sSQL, 240, False, "")

        If UpdateSubFolders Then
            Dim diRoot As New System.IO.DirectoryInfo(RootDir & DirPathFrRoot)
            For Each diSub As System.IO.DirectoryInfo In diRoot.GetDirectories()
                ' The relative path is the full sub-folder path with the first case-insensitive
                ' occurrence of RootDir removed, so RootDir 'D:\S' and 'D:\S\A\B' give '\A\B'.
                _UpdateFolderBC_ACL(RootID, RootDir, Replace(diSub.FullName, RootDir, "", 1, 1, CompareMethod.Text), True, _AdminTgt)
            Next
        End If

        colRules = Nothing
        dSecurity = Nothing

        Exit Sub
L0:
        ModuleLog("_UpdateFolderBC_ACL Err " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify, False, False)

    End Sub

    ''' <summary>
    ''' Appends Name unless it already occurs in the list, compared without case. The names built in
    ''' this module carry the '{...};' wrapping, so a repeated rule for the same identity adds
    ''' nothing.
    ''' </summary>
    Private Sub AddSGU(ByVal Name As String, ByRef SecGrpOrUser As String)
        If InStr(SecGrpOrUser, Name, CompareMethod.Text) <= 0 Then SecGrpOrUser = SecGrpOrUser & Name
    End Sub

    ''' <summary>
    ''' Strips any domain part from the identity, so 'DOMAIN\name' gives 'name', and reports whether
    ''' that name is a group in tblSecGroups or a login in tblSecLogins. Only positive answers are
    ''' cached, so unknown names are queried again for each rule. An error, including a Nothing
    ''' cache, is logged and the function returns False.
    ''' </summary>
    Private Function IsBCGroupOrUser(ByVal IdentityRef As String, ByRef NameOnly As String) As Boolean

        On Error GoTo L0
        Dim iPos As Integer
        iPos = InStrRev(IdentityRef, "\")
        If iPos > 0 Then
            NameOnly = Mid(IdentityRef, iPos + 1)
        Else
            NameOnly = IdentityRef
        End If

        ' A cached name returns its stored value, which is True, since only hits are written to
        ' the cache.
        If HT_BCSecGroupsOrUsers.Contains(NameOnly) Then Return HT_BCSecGroupsOrUsers(NameOnly)

        Dim sIdentityRef As String = SQLQuotes(NameOnly, DBType.DBStringN)
        ' The UNION returns a group ID or a login ID for that name, and a value above 0 counts as
        ' known.
        If NZInt(ExecSQLScalar("SELECT SecGroupID FROM tblSecGroups WHERE SecGroupName=" & sIdentityRef & " UNION SELECT LoginID FROM tblSecLogins WHERE UserName=" & sIdentityRef, 240, False, ""), 0) > 0 Then
            HT_BCSecGroupsOrUsers(NameOnly) = True
            Return True
        End If

        ' Leaving here returns the function's default value, False.
        Exit Function
L0:
        ModuleLog(Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify, False, False)

    End Function

End Module
