Option Explicit On

Imports System.Web
Imports System.Web.SessionState
Imports System.Dynamic
Imports System.Data.SqlClient

Imports PetersDatePackage.PetersDateObjects
Imports JsonFx.Json

Partial Public Class JSON
    Implements System.Web.IHttpHandler, System.Web.SessionState.IReadOnlySessionState

    Dim JR As New JsonFx.Json.JsonReader

    ''' <summary>
    ''' Reads the JSON payload from the form field "data", parses it into a late-bound object and
    ''' dispatches on the "Action" request parameter to one private handler. Each handler writes its
    ''' own JSON reply through SendJSON or SendJSON_Dynamic. An Action value matching no case sends
    ''' nothing from here.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        ' Errors raised inside a handler that has its own On Error trap are dealt with there. This
        ' trap catches failures in the access check, the payload read or the JSON parse.
        On Error GoTo Err
        'V5.3.22 Added error trap and implemented replacing text message to AJAX error

        If Len(NZStr(HttpContext.Current.Items("WebPartID"), "")) <= 0 Then
            ' Without a WebPartID in the request items, a NoAccess reply is sent before any input
            ' is read.
            SendJSON(ResultCodes.NoAccess, "AJAX Error", "", False, True)
            Exit Sub
        End If

        Dim iR As New JsonReader
        Dim Data, retObj
        Dim retTable As DataTable
        Dim SQL, Code, defMsg As String
        Dim TryParam As String

        If context.Request.Form("data") Is Nothing Then
            ' When the form collection has no "data" entry, the helper parses the raw POST body
            ' instead and "data" is taken from the result.
            TryParam = GetPOSTParams_IECrossDomain_BugFix(context.Request)("data")
        Else 'This is the normal way ajax will make the call
            TryParam = context.Request.Form("data")
        End If
        ' Data is whatever JsonFx produces for the payload. Handlers read its members late-bound,
        ' such as Data.RootID, and test optional ones with HasProperty.
        Data = iR.Read(TryParam)

        Dim retVal As Integer
        SQL = String.Empty
        Code = String.Empty
        retVal = 0
        retTable = Nothing

        Select Case context.Request.Params("Action")
            Case "GetRoots" : Call GetRoots(Data)
            Case "GetFolderDetails" : Call GetFolderDetails(Data)
            Case "GetChildNodes"
                Call GetChildNodes(Data)
            Case "GetFolderItems"
                Call GetFolderItems(Data)
            Case "CreateNewFolder"
                Call CreateNewFolder(Data)
            Case "CreateNewFolder2" : Call CreateNewFolder2(Data)
            Case "MoveItem"
                Call MoveItem(Data)
            Case "MoveItem2" : Call MoveItem2(Data)
            Case "RenameItem"
                Call RenameItem(Data)
            Case "RenameItem2" : Call RenameItem2(Data)
            Case "DeleteItem"
                Call DeleteItem(Data)
            Case "DeleteItem2" : Call DeleteItem2(Data)
            Case "GetUserPermission"
                Call GetUserPermission(Data)
            Case "GetPermissionGroupsNPersons"
                Call GetPermissionGroupsNPersons(Data)
            Case "GetFolderPermissions"
                Call GetFolderPermissions(Data)
            Case "UpdatePermission"
                Call UpdatePermission(Data)
            Case "ReplaceFile"
                Call ReplaceFile(Data)
            Case "GetLog"
                Call GetLog(Data)
            Case "GetLog2" : Call GetLog2(Data)
            Case "GetRootSize"
                Call GetRootSize(Data)
            Case "UpdProfile"
                Call UpdProfile(Data)
            Case "UpdDirPermissions"
                Call UpdDirPermissions(Data)
            Case "GetDirItems"
                Call GetDirItems(Data)
            Case "RefreshDirectory"
                Call RefreshDirectory(Data)
            Case "BuildPath" : Call BuildPath(Data)
        End Select
Exit Sub


Err:
        ' VB error 76 (path not found) gets its own reply code and a timestamped offline message.
        ' Every other error number gets the general error reply. Both cases are logged at urgent
        ' severity.
        Select Case Err.Number

            Case 76 ' 76 The path is not found,  Typically this is path longer than 256 ; OR the server network share connection was lost.
                SharedMain.ModuleLog("Error in iFM.JSON.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotifyUrgent, False, False) 'This error could become a repeated error and blow up the log quickly
                SendJSON(ResultCodes.DirectoryNotFound, "Server or network file storage is offline as of " & Format(Now, "d MMM yyyy HH:mm:ss") & " - please retry and if this occurs again please inform support", "", False, True)
            Case Else
                SharedMain.ModuleLog("Error in iFM.JSON.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotifyUrgent, False, False)
                SendJSON(ResultCodes.Err_GeneralError, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)
        End Select


    End Sub

    ''' <summary>
    ''' Lists the root nodes the session may see. It selects roots that have a root-level permission
    ''' row (empty DirectoryPath) matching the session's recipient condition, optionally narrowed to
    ''' one RootID.
    ''' </summary>
    Private Sub GetRoots(ByVal Data)
        'Return root folder nodes to the jQtree method

        On Error GoTo Err

        Dim retTable As DataTable = Nothing
        Dim strSQLMain As String
        Dim retObj As Object
        Dim sRecipientString As String

        ' RecipientString is a SQL condition kept in session state. It is appended verbatim to the
        ' WHERE clause, so it must already be valid SQL over the permission table's columns.
        sRecipientString = CStr(HttpContext.Current.Session("RecipientString"))

        strSQLMain = "SELECT R.RootID, RootName, RootPath " & _
                 "FROM tblFMRoots R " & _
                 "INNER JOIN tblFMDirectoriesPermission P " & _
                    "ON R.RootID = P.RootID " & _
                 "WHERE LEN(DirectoryPath) = 0 AND " & sRecipientString

        If HasProperty(Data, "RootID") = True Then
            ' The RootID filter is added only when the payload carries that property. The value
            ' passes through NZInt with a default of 0 before concatenation.
            strSQLMain = strSQLMain & " AND R.RootID = " & NZInt(Data.RootID, 0)
        End If

        ' Several permission rows can match one root, so GROUP BY collapses them to one row per
        ' root. DispOrder is in the group list so that ORDER BY DispOrder is allowed.
        strSQLMain = strSQLMain & " GROUP BY R.RootID, RootName, RootPath, DispOrder ORDER BY DispOrder ASC"

        ExecSQLDR(strSQLMain, retTable, 240, False, "")

        retObj = New ExpandoObject
        ' The table is wrapped as the Tbl property of an ExpandoObject so that SendJSON_Dynamic
        ' serializes it under that name.
        retObj.Tbl = New JSONRetTbl(retTable, False)
        SendJSON_Dynamic(ResultCodes.Success, "", retObj, False, True)
        Exit Sub

Err:
        SharedMain.ModuleLog("JSON.ashx GetRoots() Err: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify, False, False)
        SendJSON(ResultCodes.Err_GeneralError, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)

    End Sub

    ''' <summary>
    ''' Returns one folder's permission-table path data joined to its root's name and path. Unlike
    ''' GetRoots and GetChildNodes, no session recipient condition is added to this query.
    ''' </summary>
    Private Sub GetFolderDetails(ByVal Data)
        'Return FieldData details about a specific folder

        On Error GoTo Err

        Dim retTable As DataTable = Nothing
        Dim strSQLMain, DirectoryPath As String

        DirectoryPath = CStr(IIf(HasProperty(Data, "DirectoryPath"), NZStr(Data.DirectoryPath, ""), ""))

        ' NumOfChild counts distinct paths in the same root whose ParentDir is this folder. A
        ' folder with children A and B, each having several permission rows, gets 2.
        strSQLMain = "SELECT DISTINCT(DirectoryPath), " & _
              "ParentDir, " & _
              "(SELECT COUNT(DISTINCT(DirectoryPath)) FROM tblFMDirectoriesPermission WHERE ParentDir = DP.DirectoryPath AND RootID = DP.RootID) AS 'NumOfChild', " & _
                "RootName, R.RootID, RootPath " & _
              "FROM tblFMDirectoriesPermission DP " & _
              "INNER JOIN tblFMRoots R " & _
                "ON DP.RootID = R.RootID " & _
              "WHERE DirectoryPath = " & SQLQuotes(DirectoryPath, DBType.DBStringN) & " AND DP.RootID = " & NZInt(Data.RootID, 0)

        Dim retObj As Object
        Dim retVal As Integer

        retVal = ExecSQLDR(strSQLMain, retTable, 240, False, "")

        retObj = New ExpandoObject
        retObj.Tbl = New JSONRetTbl(retTable, False)
        SendJSON_Dynamic(ResultCodes.Success, "Details for directory path: " & DirectoryPath, retObj, False, True)
        Exit Sub

Err:
        SharedMain.ModuleLog("JSON.ashx GetFolderDetails() Err: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify, False, False)
        SendJSON(ResultCodes.Err_GeneralError, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)

    End Sub


    ''' <summary>
    ''' Returns the folders whose ParentDir equals the given path within one root and whose
    ''' permission rows match the session's recipient condition. An empty ParentDir gives the
    ''' top-level folders, while root rows with an empty DirectoryPath are excluded by the LEN test.
    ''' </summary>
    Private Sub GetChildNodes(ByVal Data)
        'Return a list of folder nodes within specified folder to jQtree

        On Error GoTo Err

        Dim retTable As DataTable = Nothing
        Dim strSQLMain As String
        Dim retObj As Object
        Dim ParentDir As String
        Dim sRecipientString As String

        ParentDir = CStr(IIf(HasProperty(Data, "ParentDir"), NZStr(Data.ParentDir, ""), ""))
        sRecipientString = CStr(HttpContext.Current.Session("RecipientString"))

        strSQLMain = _
            "SELECT DISTINCT(DirectoryPath), " & _
                "ParentDir, " & _
                "(SELECT COUNT(DISTINCT(DirectoryPath)) FROM tblFMDirectoriesPermission WHERE ParentDir = DP.DirectoryPath AND RootID = DP.RootID) AS 'NumOfChild' " & _
            "FROM tblFMDirectoriesPermission DP " & _
            "WHERE LEN(ISNULL(DirectoryPath, '')) > 0 AND " & _
                "ParentDir = " & SQLQuotes(ParentDir, DBType.DBStringN) & _
                " AND RootID = " & NZInt(Data.RootID, 0) & " AND " & sRecipientString

        ExecSQLDR(strSQLMain, retTable, 240, False, "")

        retObj = New ExpandoObject
        retObj.Tbl = New JSONRetTbl(retTable, False)
        ' The reply message names the parent, or "Root" when ParentDir is empty.
        SendJSON_Dynamic(ResultCodes.Success, CStr("Child Nodes for ParentDir: " & IIf(String.IsNullOrEmpty(ParentDir), "Root", ParentDir)), retObj, False, True)
        Exit Sub

Err:
        SharedMain.ModuleLog("JSON.ashx GetChildNodes() Err: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify, False, False)
        SendJSON(ResultCodes.Err_GeneralError, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)

    End Sub

    ''' <summary>
    ''' Builds one combined listing for a directory. Subfolders come from the permission table and
    ''' files come from the disk, both placed into a single table with the same columns so the
    ''' client can treat every row alike.
    ''' </summary>
    Private Sub GetFolderItems(ByVal Data)
        'Return files and folders within specified directory

        On Error GoTo Err

        Dim DirFullPath As System.IO.DirectoryInfo
        Dim rFiles As System.IO.FileInfo()
        Dim DirectoryPath As String
        Dim retTable As New DataTable
        Dim dr As DataRow
        Dim retObj
        Dim RootID As Integer = NZInt(Data.RootID, 0)

        DirectoryPath = CStr(IIf(HasProperty(Data, "DirectoryPath"), NZStr(Data.DirectoryPath, ""), ""))

        ' The containment check runs before any database or disk access, so a relative path that
        ' climbs out of the root gets the NoAccess reply.
        If IsWithinRoot(GetRootDir(RootID), DirectoryPath) = False Then
            SendJSON(ResultCodes.NoAccess, "Directory path not found.", "", False, True)
            Exit Sub
        End If
        Dim viewRights As Hashtable = Nothing
        ' Both conditions are needed: the permission lookup must succeed and key "4" of the
        ' returned rights must be "Y". Otherwise the "no permission to view" reply is sent.
        If Not getDirectoryPermissions2(RootID, DirectoryPath, viewRights) OrElse viewRights("4") <> "Y" Then
            SendJSON(ResultCodes.NoAccess, "You do not have permission to view this folder.", "", False, True)
            Exit Sub
        End If

        'Define JSON columns for files and folders
        retTable.Columns.Add(New DataColumn("Type", GetType(String)))
        retTable.Columns.Add(New DataColumn("Name", GetType(String)))
        retTable.Columns.Add(New DataColumn("Size", GetType(String)))
        retTable.Columns.Add(New DataColumn("Desc", GetType(String)))
        retTable.Columns.Add(New DataColumn("Icon", GetType(String)))
        retTable.Columns.Add(New DataColumn("Modified", GetType(String)))
        retTable.Columns.Add(New DataColumn("RelPath", GetType(String)))
        retTable.Columns.Add(New DataColumn("DLink", GetType(String)))
        retTable.Columns.Add(New DataColumn("OLink", GetType(String)))
        retTable.Columns.Add(New DataColumn("NumOfChild", GetType(String)))
        retTable.Columns.Add(New DataColumn("Rights", GetType(String)))

        Dim strSQLMain As String
        Dim arrListRights As New ArrayList
        Dim sRecipientString As String
        sRecipientString = CStr(HttpContext.Current.Session("RecipientString"))
        Dim dirTable As DataTable

        ' Name is the text after the last backslash. For "\Projects\Plans", REVERSE gives
        ' "snalP\stcejorP\", CHARINDEX is 6 and RIGHT(path, 5) is "Plans". Parent is blank when
        ' the only backslash is the first character: "\Plans" has length 6 and CHARINDEX 6. A
        ' folder is listed only if it has permission rows 4, 2, 3 and 1, because of the inner
        ' self-joins, and its view row matches the recipient condition. The share row is a LEFT
        ' JOIN, so it may be missing.
        strSQLMain = "SELECT DISTINCT RIGHT(viewp.DirectoryPath,CHARINDEX('\',REVERSE(viewp.DirectoryPath))-1)" & _
             " AS Name, viewp.DirectoryPath, CASE WHEN LEN(viewp.DirectoryPath) = CHARINDEX('\',REVERSE(viewp.DirectoryPath)) THEN '' ELSE viewp.ParentDir END AS Parent," & _
             " CASE WHEN " & sRecipientString.Replace("Target", "editp.Target") & " THEN 'Y' ELSE 'N' END AS e, CASE WHEN " & sRecipientString.Replace("Target", "addp.Target") & " THEN 'Y' ELSE 'N' END AS a," & _
             " CASE WHEN " & sRecipientString.Replace("Target", "secp.Target") & " THEN 'Y' ELSE 'N' END AS s, CASE WHEN " & sRecipientString.Replace("Target", "sharep.Target") & " THEN 'Y' ELSE 'N' END AS sh," & _
             " (SELECT COUNT(DISTINCT(DirectoryPath)) FROM tblFMDirectoriesPermission WHERE ParentDir = viewp.DirectoryPath AND RootID = viewp.RootID) AS 'NumOfChild'" & _
             " FROM tblFMDirectoriesPermission viewp" & _
             " JOIN tblFMDirectoriesPermission editp ON editp.DirectoryPath=viewp.DirectoryPath" & _
             " JOIN tblFMDirectoriesPermission addp ON addp.DirectoryPath=viewp.DirectoryPath" & _
             " JOIN tblFMDirectoriesPermission secp ON secp.DirectoryPath=viewp.DirectoryPath" & _
             " LEFT JOIN tblFMDirectoriesPermission sharep ON sharep.DirectoryPath=viewp.DirectoryPath AND sharep.RootID=viewp.RootID AND sharep.Permission = 5" & _
             " WHERE viewp.RootID=" & RootID & " AND editp.RootID=" & RootID & " AND addp.RootID=" & RootID & _
             " AND secp.RootID=" & RootID & " AND viewp.DirectoryPath != '' AND viewp.ParentDir = " & SQLQuotes(DirectoryPath.TrimEnd(CChar("\")), DBType.DBStringN) & _
             " AND viewp.Permission=4 AND " & sRecipientString.Replace("Target", "viewp.Target") & " AND editp.Permission=2 " & _
             " AND addp.Permission=3 AND secp.Permission=1 ORDER BY Name"

        Dim strMsg, retVal As Integer

        dirTable = Nothing
        retVal = ExecSQLDR(strSQLMain, dirTable, 240, False, "")

        ' Folder rows are added only when ExecSQLDR returns a positive value. Otherwise the
        ' listing holds files alone.
        If retVal > 0 Then
            For Each row As DataRow In dirTable.Rows
                dr = retTable.NewRow
                dr("Type") = "folder"
                dr("Name") = NZStr(row("Name"), "")
                dr("Size") = ""
                dr("Desc") = "File Folder"
                dr("Icon") = "folder"
                dr("Modified") = ""
                dr("RelPath") = row("DirectoryPath")
                dr("DLink") = ""
                dr("OLink") = ""
                dr("NumOfChild") = NZInt(row("NumOfChild"), 0)
                ' Rights packs the edit, add and security flags in that order, separated by
                ' Chr(149). The share flag "sh" from the query is not included.
                dr("Rights") = NZStr(row("e"), "") & Chr(149) & NZStr(row("a"), "") & Chr(149) & NZStr(row("s"), "")
                retTable.Rows.Add(dr)
            Next
        End If

        ' The disk path is the root directory and DirectoryPath joined as plain text. GetFiles
        ' returns files only, so subfolders on disk appear only through their database rows.
        DirFullPath = New System.IO.DirectoryInfo(GetRootDir(RootID) & DirectoryPath)
        rFiles = DirFullPath.GetFiles()

        For Each file As System.IO.FileInfo In rFiles
            dr = retTable.NewRow
            dr("Type") = "file"
            dr("Name") = NZStr(file.Name, "")
            dr("Size") = formatFileSize(file.Length)
            dr("Desc") = getFriendlyFileTypeDesc(file.Extension)
            dr("Icon") = file.Extension.ToLower.Replace(".", "") 'Strips the dot
            dr("Modified") = file.LastWriteTime.ToString("ddd, dd MMM yyyy")
            ' For a file, RelPath is the directory that contains it, not the file's own path.
            dr("RelPath") = DirectoryPath
            ' The root ID, folder and file name are sent as separate query parameters to
            ' FileUpload.ashx, with folder and file name URL-encoded so that spaces, ampersands
            ' and the like survive.
            dr("DLink") = "FileUpload.ashx?Action=DownloadFile&RID=" & RootID & "&FID=" & HttpUtility.UrlEncode(DirectoryPath) & "&FN=" & HttpUtility.UrlEncode(file.Name)
            dr("OLink") = "FileUpload.ashx?Action=OpenFile&RID=" & RootID & "&FID=" & HttpUtility.UrlEncode(DirectoryPath) & "&FN=" & HttpUtility.UrlEncode(file.Name)
            dr("NumOfChild") = 0
            ' Every file row gets the fixed rights Y, N, N, whatever folder rights the user holds.
            dr("Rights") = "Y" & Chr(149) & "N" & Chr(149) & "N"
            retTable.Rows.Add(dr)
        Next

        'Build JSON to return
        retObj = New ExpandoObject
        retObj.Tbl = New JSONRetTbl(retTable, False)
        SendJSON_Dynamic(ResultCodes.Success, "Files & Directories for " & DirFullPath.ToString & ": ", retObj, False, True)
        Exit Sub

Err:
        SharedMain.ModuleLog("JSON.ashx GetFolderItems() Err: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify, False, False)
        SendJSON(ResultCodes.Err_GeneralError, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)

    End Sub

    ''' <summary>
    ''' Validates the new name and checks it stays within the root. It then creates the folder on
    ''' disk via createFolder, clears any permission rows stored for the new path and inserts fresh
    ''' ones via insertFolderIntoDB. Custom reply codes: 10002 for a bad name, 10003 for a failed
    ''' database insert, 10004 for a failed disk create and 10005 for an existing folder.
    ''' </summary>
    Private Sub CreateNewFolder(ByVal Data)
        'Create a new directory and insert it to the database

        On Error GoTo Err

        Dim DirectoryPath As String
        Dim NewFolderPath As String
        Dim RelPath As String
        Dim strMsg As String = String.Empty
        Dim retInfo As New modFMCore.folderExistsInfo
        Dim NewFoldername As String
        Dim RootID As Integer = NZInt(Data.RootID, 0)

        DirectoryPath = CStr(IIf(HasProperty(Data, "DirectoryPath"), NZStr(Data.DirectoryPath, ""), ""))
        NewFoldername = NZStr(Data.NewFoldername, "")

        ' The characters rejected here are those Windows forbids in file names. A path separator
        ' in the name would also let it add nested levels.
        If NewFoldername.IndexOfAny("\/:*?""<>|".ToCharArray) >= 0 Then
            'This may cause invalid operation errors if creating folder into future database records
            SendJSON(10002, "A folder name cannot contain any of the following characters: \/:*?""<>|", "", False, True)
            Exit Sub
        End If

        RelPath = DirectoryPath
        NewFolderPath = DirectoryPath & "\" & NewFoldername

        ' The check resolves "." and "..", so a name of ".." under "\A" resolves to the root
        ' itself and passes. Anything resolving above the root is refused.
        If IsWithinRoot(GetRootDir(RootID), NewFolderPath) = False Then
            SendJSON(ResultCodes.NoAccess, "Directory path not found.", "", False, True)
            Exit Sub
        End If

        ' A new folder is created only when folderExists returns False. A True result gives reply
        ' 10005 with nothing changed.
        If folderExists(RootID, NewFolderPath, True, FMPermissions.Read, True, retInfo, strMsg) = False Then
            Dim createErr As New modFMCore.createFolderError
            Dim insertErr As New modFMCore.insertFolderError
            If createFolder(RootID, RelPath, NewFoldername, True, createErr, strMsg, True) = True Then
                'Delete temp folder used to create in database
                Dim delSql As String = " DELETE FROM tblFMDirectoriesPermission" & _
                                       " WHERE RootID=" & RootID & " AND DirectoryPath=" & SQLQuotes(NewFolderPath, DBType.DBStringN)
                ' The delete must come before the existence test below. Once it succeeds, that
                ' test normally returns False and the insert runs, which gives the path a fresh
                ' set of permission rows.
                ExecSQLNonQuery(delSql, 240, False, "")
                If directoryExistsInDatabase(RootID, NewFolderPath) = False Then
                    If insertFolderIntoDB(RootID, RelPath, NewFoldername, Nothing, True, insertErr, strMsg) = False Then
                        'Log Error
                        SharedMain.ModuleLog("CreateNewFolder (insertFolderIntoDB) Err: " & strMsg, SeverityLvl.DebugInfo, False, False)
                        SendJSON(10003, "Error creating folder record in database.", "", False, True)
                    Else
                        SendJSON(ResultCodes.Success, "Folder " & NewFoldername & " created successfully.", "", False, True)
                    End If
                Else
                    ' If rows for the path are still present after the delete, success is reported
                    ' without inserting.
                    SendJSON(ResultCodes.Success, "Folder " & NewFoldername & " created successfully.", "", False, True)
                End If
            Else
                'Log Error
                SharedMain.ModuleLog("CreateNewFolder (createFolder) Err: " & strMsg, SeverityLvl.DebugInfo, False, False)
                SendJSON(10004, "Error creating new folder.", "", False, True)
            End If
        Else
            SendJSON(10005, "There is already a similar folder in this directory.", "", False, True)
        End If
        Exit Sub

Err:
        SharedMain.ModuleLog("JSON.ashx CreateNewFolder() Err: " & Err.Number & " " & Err.Description, SeverityLvl.ErrorNotify, False, False)
        SendJSON(ResultCodes.Err_GeneralError, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)

    End Sub

    ''' <summary>
    ''' Appending the separator in the StartsWith test stops a sibling such as "D:\FilesOld" from
    ''' matching a root of "D:\Files". Example: root "D:\Files" with relPath "\A\..\..\x" resolves
    ''' to "D:\x", which is neither equal to the root nor under "D:\Files\", so the result is False.
    ''' Comparison ignores case.
    ''' </summary>
    Private Function IsWithinRoot(ByVal rootDir As String, ByVal relPath As String) As Boolean
        'Checks that the combined path resolves to the root folder or a folder below it
        Dim sep As Char() = {System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar}
        Dim combined As String = NZStr(rootDir, "") & NZStr(relPath, "")
        ' Trailing separators are trimmed from both sides so "D:\Files\" and "D:\Files" compare
        ' equal. An empty rootDir resolves against the process's current directory.
        Dim basePath As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(rootDir), ".", rootDir)).TrimEnd(sep)
        Dim fullPath As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(combined), ".", combined)).TrimEnd(sep)
        Return fullPath.Equals(basePath, StringComparison.OrdinalIgnoreCase) OrElse _
            fullPath.StartsWith(basePath & System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
