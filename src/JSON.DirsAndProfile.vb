' Serves a JSON request handler's actions for file folders and user profiles. GetDirItems lists
' one folder: its subfolders come from the database, filtered to those the current login or one of
' its groups holds permission rows on, and its files come from disk; both go into one table sent
' as JSON. RefreshDirectory asks a local service to resync a folder, then polls it a few times to
' see whether the request has left its queue. BuildPath checks a relative path against its root,
' then creates each missing level on disk and in the database and returns the final DirID.
' UpdProfile checks permission, then splits the submitted fields between a person update and a
' role update and reports the combined result.
Imports IGWebAppSecure
Imports System.Web
Imports System.Web.SessionState
Imports System.Data.odbc
Imports System.IO
Imports System.Security.Cryptography
Imports System.Web.Mail.SmtpMail
Imports System.Text.RegularExpressions
Imports iFileManager.JSON
Imports iFileManager.modFMCore
Imports BizCubeMain.clsGenericBizSenseSvc
Imports System.Data.SqlClient
Imports JsonFx.Json
Imports System.Dynamic
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Partial Public Class JSON
    Implements System.Web.IHttpHandler, IReadOnlySessionState

#Region ""

    ''' <summary>
    ''' Runs in a fixed order: look up the folder, confirm it exists on disk, then add database
    ''' subfolders before disk files, so folders always precede files in the output. Every exit
    ''' sends exactly one JSON response.
    ''' </summary>
    Private Sub GetDirItems(ByVal Data As Object)
        Dim dirID As Integer = modData.NZInt(Data.DirID, 0)
        Dim dtRetFullList As New DataTable
        Dim dirPath As String = String.Empty
        Dim tmpDirPath As String
        Dim rootID As Integer
        Dim dtDirPath As DataTable = Nothing
        Dim tmpPath As String = String.Empty
        Dim rootPath As String = String.Empty
        Dim rootType As String = String.Empty
        Dim sql As String
        ' Fetches the root's path, type and ID together with the stored DirectoryPath for the
        ' requested DirID, in one joined row.
        sql = "SELECT FMR.*, FMD.DirectoryPath FROM tblFMRoots FMR INNER JOIN tblFMDirs FMD ON FMR.RootID = FMD.RootID WHERE DirID = " & modData.SQLQuotes(dirID, modData.DBType.DBNumeric) & ";"
        ' If no row matches, dirPath, rootPath and rootType stay empty and rootID stays 0.
        ' Path.Combine("", "") is "", and Directory.Exists("") is False, so an unknown DirID ends
        ' in the DirectoryNotFound reply below.
        If modData.ExecSQLDR(sql, dtDirPath, 240) > 0 Then
            dirPath = dtDirPath.Rows(0).Item("DirectoryPath")
            rootPath = dtDirPath.Rows(0).Item("RootPath")
            rootType = dtDirPath.Rows(0).Item("RootType")
            rootID = dtDirPath.Rows(0).Item("RootID")
        End If
        ' tmpDirPath keeps the path exactly as stored, before RemoveFirstChar changes dirPath.
        ' RelPath and the FID value in the file links use this stored form. Path.Combine returns
        ' its second argument alone when that argument is rooted, such as "\Docs", which is why
        ' the combined paths use the altered dirPath instead.
        tmpDirPath = dirPath
        If Not String.IsNullOrEmpty(dirPath) Then
            dirPath = modFMCore.RemoveFirstChar(dirPath)
        End If
        If Not Directory.Exists(Path.Combine(rootPath, dirPath)) Then
            'folder does not exists physically.
            modJSON.SendJSON(modJSON.ResultCodes.DirectoryNotFound, "Folder does not exists physically.")
            Exit Sub
        End If
        ' These columns are the JSON shape that folders and files share. File rows fill DirID,
        ' NumOfChild and every permission flag with 0, and folder rows leave Size, Modified,
        ' CreationDate and the links empty.
        dtRetFullList.Columns.Add(New DataColumn("DirID", GetType(Integer)))
        dtRetFullList.Columns.Add(New DataColumn("Type", GetType(String)))
        dtRetFullList.Columns.Add(New DataColumn("Name", GetType(String)))
        dtRetFullList.Columns.Add(New DataColumn("Size", GetType(String)))
        dtRetFullList.Columns.Add(New DataColumn("Desc", GetType(String)))
        dtRetFullList.Columns.Add(New DataColumn("Icon", GetType(String)))
        dtRetFullList.Columns.Add(New DataColumn("Modified", GetType(String)))
        dtRetFullList.Columns.Add(New DataColumn("CreationDate", GetType(String)))
        dtRetFullList.Columns.Add(New DataColumn("RelPath", GetType(String)))
        dtRetFullList.Columns.Add(New DataColumn("DLink", GetType(String)))
        dtRetFullList.Columns.Add(New DataColumn("OLink", GetType(String)))
        dtRetFullList.Columns.Add(New DataColumn("NumOfChild", GetType(Integer)))
        dtRetFullList.Columns.Add(New DataColumn("Security", GetType(Integer)))
        dtRetFullList.Columns.Add(New DataColumn("Edit", GetType(Integer)))
        dtRetFullList.Columns.Add(New DataColumn("Add", GetType(Integer)))
        dtRetFullList.Columns.Add(New DataColumn("View", GetType(Integer)))
        dtRetFullList.Columns.Add(New DataColumn("Share", GetType(Integer)))
        dtRetFullList.Columns.Add(New DataColumn("FromAD", GetType(Integer)))

        Dim lToSort As New ArrayList
        ' The innermost select keeps permission rows for children of dirID that belong either to
        ' the current login (IsLoginID = 1) or to a group containing that login (IsLoginID = 0).
        ' PIVOT turns Permission values 1 to 5 into columns [1] to [5], and each CASE turns the
        ' presence of a value into 1 or 0. GROUP BY with MAX then merges one directory's several
        ' grants, so a flag is 1 if any grant gives it. A folder with no matching grant is not
        ' returned at all.
        sql = "SELECT DirID, Name, FromAD, DirectoryPath, ParentDirID, " & _
        "RootPath, RootName, DispOrder, RootType, MAX([Security]) AS 'Security', " & _
        "MAX([Edit]) AS 'Edit', MAX([Add]) AS 'Add', MAX([View]) AS 'View', " & _
        "MAX([Share]) AS 'Share', NumOfChild FROM " & _
        "(SELECT DirID, CASE WHEN CHARINDEX('\',DirectoryPath)>0 THEN RIGHT(DirectoryPath,CHARINDEX('\',REVERSE(DirectoryPath))-1) ELSE DirectoryPath END AS Name, " & _
        "FMGroupIDOrLoginID, IsLoginID, CASE WHEN FromAD = 1 THEN 1 ELSE 0 END AS FromAD, DoingADResync, DirectoryPath, ParentDirID, RootPath, RootName, DispOrder, RootType, " & _
        "CASE WHEN [1] IS NULL THEN 0 ELSE 1 END AS 'Security', " & _
        "CASE WHEN [2] IS NULL THEN 0 ELSE 1 END AS 'Edit', " & _
        "CASE WHEN [3] IS NULL THEN 0 ELSE 1 END AS 'Add', " & _
        "CASE WHEN [4] IS NULL THEN 0 ELSE 1 END AS 'View', " & _
        "CASE WHEN [5] IS NULL THEN 0 ELSE 1 END AS 'Share', " & _
        "(SELECT COUNT(DirID) FROM tblFMDirs WHERE ParentDirID = Permission.DirID) AS 'NumOfChild' " & _
        "FROM (SELECT FMDP.*, FMD.DirectoryPath, FMD.ParentDirID, FMR.RootPath, FMR.RootName, FMR.DispOrder, FMR.RootType " & _
        "FROM " & _
        "tblFMDirs FMD " & _
        "INNER JOIN tblFMRoots FMR ON FMD.RootID = FMR.RootID " & _
        "INNER JOIN tblFMDirPermissions FMDP ON FMD.DirID = FMDP.DirID " & _
        "WHERE ParentDirID = " & modData.SQLQuotes(dirID, modData.DBType.DBNumeric) & _
        " AND ((FMGroupIDOrLoginID = " & IGWebAppSecure.Main.GetCurrentLoginID & " " & _
        "AND IsLoginID = 1) OR (FMGroupIDOrLoginID IN " & _
        "(SELECT FMGroupID FROM tblFMGroupPersons WHERE LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID & ") " & _
        "AND IsLoginID = 0))) tmp2 " & _
        "PIVOT (MIN(Permission) FOR " & _
        "Permission in ([1],[2],[3],[4],[5])) AS Permission) tmp " & _
        "GROUP BY DirID, Name, DirectoryPath, ParentDirID, RootPath, RootName, DispOrder, RootType, FromAD, NumOfChild ORDER BY Name, FromAD DESC;"
        Dim dtData As DataTable = Nothing
        If modData.ExecSQLDR(sql, dtData, 240) > 0 Then
            ' Copies each grouped row into a folder entry. Type, Desc and Icon are fixed as
            ' "folder", and RelPath is the child's own stored DirectoryPath.
            For Each dr As DataRow In dtData.Rows
                Dim row As DataRow = dtRetFullList.NewRow
                row.Item("DirID") = modData.NZInt(dr("DirID"), 0)
                row.Item("Type") = "folder"
                row.Item("Name") = modData.NZStr(dr("Name"), "")
                row.Item("Size") = ""
                row.Item("Desc") = "File Folder"
                row.Item("Icon") = "folder"
                row.Item("Modified") = ""
                row.Item("CreationDate") = ""
                row.Item("RelPath") = dr("DirectoryPath")
                row.Item("DLink") = ""
                row.Item("OLink") = ""
                row.Item("NumOfChild") = modData.NZInt(dr("NumOfChild"), 0)
                row.Item("Security") = modData.NZInt(dr("Security"), 0)
                row.Item("Edit") = modData.NZInt(dr("Edit"), 0)
                row.Item("Add") = modData.NZInt(dr("Add"), 0)
                row.Item("View") = modData.NZInt(dr("View"), 0)
                row.Item("Share") = modData.NZInt(dr("Share"), 0)
                row.Item("FromAD") = modData.NZInt(dr("FromAD"), 0)

                dtRetFullList.Rows.Add(row)
            Next
        End If
        ' The file listing is rooted at GetRootDir(rootID), while the existence check above used
        ' RootPath from the query. GetFiles without arguments returns only this folder's files,
        ' not subfolders, so folders on disk show up only through the database rows above.
        Dim di As New DirectoryInfo(Path.Combine(GetRootDir(rootID), dirPath))
        Dim files() As FileInfo = di.GetFiles
        Dim r As DataRow
        For Each file As FileInfo In files
            r = dtRetFullList.NewRow
            r.Item("DirID") = 0
            r.Item("Type") = "file"
            r.Item("Name") = modData.NZStr(file.Name, "")
            ' Size and Desc come from formatFileSize and getFriendlyFileTypeDesc. Icon is the
            ' extension lowercased without its dot: ".PDF" becomes "pdf", and a file with no
            ' extension gets "".
            r.Item("Size") = formatFileSize(file.Length)
            r.Item("Desc") = getFriendlyFileTypeDesc(file.Extension)
            r.Item("Icon") = file.Extension.ToLower.Replace(".", "")
            ' Only the dates are compared, so a file written at 23:59 yesterday counts as 1 day at
            ' 00:01 today. For days 0 to 7 a relative label is placed before the date, with "<br
            ' />" between them for the client to show on two lines. For example, a file written on
            ' the 3rd and listed on the 10th gives 7 and "A week ago". Larger gaps, and negative
            ' ones from future timestamps, show only the date.
            Select Case (Now.Date - file.LastWriteTime.Date).Days
                Case 0
                    r.Item("Modified") = "Today" & "<br />" & file.LastWriteTime.ToString("ddd, dd MMM yyyy")
                Case 1
                    r.Item("Modified") = "Yesterday" & "<br />" & file.LastWriteTime.ToString("ddd, dd MMM yyyy")
                Case 2
                    r.Item("Modified") = "2 days ago" & "<br />" & file.LastWriteTime.ToString("ddd, dd MMM yyyy")
                Case 3
                    r.Item("Modified") = "3 days ago" & "<br />" & file.LastWriteTime.ToString("ddd, dd MMM yyyy")
                Case 4
                    r.Item("Modified") = "4 days ago" & "<br />" & file.LastWriteTime.ToString("ddd, dd MMM yyyy")
                Case 5
                    r.Item("Modified") = "5 days ago" & "<br />" & file.LastWriteTime.ToString("ddd, dd MMM yyyy")
                Case 6
                    r.Item("Modified") = "6 days ago" & "<br />" & file.LastWriteTime.ToString("ddd, dd MMM yyyy")
                Case 7
                    r.Item("Modified") = "A week ago" & "<br />" & file.LastWriteTime.ToString("ddd, dd MMM yyyy")
                Case Else
                    r.Item("Modified") = file.LastWriteTime.ToString("ddd, dd MMM yyyy")
            End Select
            ' The CreationDate column is typed String, so the DateTime is stored as its text form.
            r.Item("CreationDate") = file.CreationTime
            r.Item("RelPath") = tmpDirPath
            ' Both links carry the root ID plus the URL-encoded stored folder path and file name.
            ' A backslash is encoded as %5c, so "\Docs" travels as "%5cDocs". Only the Action
            ' value differs between the two links.
            r.Item("DLink") = "FileUpload.ashx?Action=DownloadFile&RID=" & rootID & "&FID=" & HttpUtility.UrlEncode(tmpDirPath) & "&FN=" & HttpUtility.UrlEncode(file.Name)
            r.Item("OLink") = "FileUpload.ashx?Action=OpenFile&RID=" & rootID & "&FID=" & HttpUtility.UrlEncode(tmpDirPath) & "&FN=" & HttpUtility.UrlEncode(file.Name)
            r.Item("NumOfChild") = 0
            r.Item("Security") = 0
            r.Item("Edit") = 0
            r.Item("Add") = 0
            r.Item("View") = 0
            r.Item("Share") = 0
            r.Item("FromAD") = 0

            dtRetFullList.Rows.Add(r)
        Next

        ' An ExpandoObject lets the Tbl member be attached at run time for SendJSON_Dynamic to
        ' serialize. The message includes di.ToString, the combined folder path used for the
        ' listing.
        Dim oOut As Object = New System.Dynamic.ExpandoObject()
        oOut.Tbl = New modJSON.JSONRetTbl(dtRetFullList, False)
        modJSON.SendJSON_Dynamic(modJSON.ResultCodes.Success, "Files & Directories for " & di.ToString & ": ", oOut)

    End Sub

    ''' <summary>
    ''' Returns True when the current login is a member of security group 3, or when the current
    ''' contact's person ID equals PersonID. The group count runs first, and OrElse skips the person
    ''' lookup when the count is above zero.
    ''' </summary>
    Private Function HasPersonPermission(ByVal PersonID As Integer) As Boolean

        Dim strSql As String
        strSql = "SELECT COUNT(LoginID) FROM tblSecGroupPersons WHERE LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID() & " AND SecGroupID = 3;"

        If modData.ExecSQLScalar(strSql, 240) > 0 _
            OrElse iContact.iContact.GetCurrentPersonID = PersonID Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Finds the service registered for "FileMgrService.exe", sends it a sync request for RootID
    ''' and RelPath on the local machine, and, if the request is accepted, polls whether it is still
    ''' queued. Each outcome maps to its own result code, and a missing service name is reported
    ''' before any message is sent.
    ''' </summary>
    Private Sub RefreshDirectory(ByVal Data As Object)
        Dim clsBzSvc As BizCubeMain.clsGenericBizSenseSvc
        Dim sRet As String
        Dim iT As Integer

        Dim strSvcName As String = BizCubeMain.clsGenericBizSenseSvc.GetServiceName("FileMgrService.exe")
        If Len(strSvcName) > 0 Then
            clsBzSvc = New BizCubeMain.clsGenericBizSenseSvc(strSvcName, "127.0.0.1")

            sRet = ""
            ' The message is pipe-delimited, for example "SYNCFLD|4|\Docs". Its reply comes back
            ' through sRet, with 1000 passed as each call's wait argument. Only the exact reply
            ' "SYNCFLD OK" counts as accepted.
            clsBzSvc.SendMsg("SYNCFLD|" & modData.NZInt(Data.RootID, 0) & "|" & modData.NZStr(Data.RelPath, ""), 1000, sRet)

            If sRet = "SYNCFLD OK" Then

                'Wait for msg awhile
                iT = 3
                sRet = ""
                ' Sends at most three queries, one right after another, with no pause apart from
                ' each call's own wait. If the three replies are anything other than "NOT_IN_Q",
                ' iT reaches 0 and the delayed-refresh code is sent instead of success.
                Do While sRet <> "NOT_IN_Q" AndAlso iT > 0
                    clsBzSvc.SendMsg("QRYSFLD|" & modData.NZInt(Data.RootID, 0) & "|" & modData.NZStr(Data.RelPath, ""), 1000, sRet)
                    iT -= 1
                Loop

                If sRet = "NOT_IN_Q" Then 'msg not in queue
                    SendJSON(modJSON.ResultCodes.Success, "Folder refreshed successfully.")
                Else
                    SendJSON(modJSON.ResultCodes.DirectoryRefreshDelayed, "Folder refresh is taking awhile (sync request is still in queue), please wait and try again.")
                End If

            Else
                SendJSON(modJSON.ResultCodes.DirectoryRefreshFailed, "Unable to request refresh of folder. Please contact the administrator.")
            End If
        Else
            SendJSON(modJSON.ResultCodes.ServiceSettingsNotFound, "Could not locate service settings to wake service.")
        End If

        ' Drops the references on every path through the method. The service object has no Dispose
        ' call here.
        strSvcName = Nothing
        clsBzSvc = Nothing

    End Sub

    ''' <summary>
    ''' Works in two passes over the same segments. The first pass validates every segment before
    ''' anything is created. The second pass creates each missing level from the top down, so a
    ''' parent always exists before its child is made. The DirID of the full path is looked up
    ''' afterwards and returned with Success, even if some level could not be created.
    ''' </summary>
    Private Sub BuildPath(ByVal Data As Object)
        Dim rootID As Integer = modData.NZInt(Data.RootID, 0)
        Dim dirPath As String = modData.NZStr(Data.RelPath, "")
        Dim newDirectoryPath As String = String.Empty
        ' Makes dirPath start with "\", the form used in DirectoryPath for the final lookup. For
        ' example, "Docs\2020" becomes "\Docs\2020", and "\Docs\2020" is left as it is.
        If dirPath.StartsWith("\") Then
            newDirectoryPath = dirPath.Substring(1, dirPath.Length - 1)
        Else
            newDirectoryPath = dirPath
            dirPath = "\" & dirPath
        End If
        Dim p() As String
        ' Because dirPath starts with "\", Split always gives an empty first element. "\Docs\2020"
        ' becomes {"", "Docs", "2020"}. The empty part combines to "", which IsInsideRoot accepts
        ' as the root itself.
        p = Split(dirPath, "\")
        Dim rootDir As String = GetRootDir(rootID)
        Dim pathCheck As String = String.Empty
        For Each pathPart As String In p
            ' A ".." segment is refused outright. Every cumulative prefix is also checked, not
            ' just the full path, so the request stops as soon as any prefix resolves outside the
            ' root. In that case nothing is created on disk or in the database.
            If pathPart = ".." Then
                SendJSON(modJSON.ResultCodes.DirectoryNotFound, "Invalid folder path.")
                Exit Sub
            End If
            pathCheck = Path.Combine(pathCheck, pathPart)
            If Not IsInsideRoot(rootDir, pathCheck) Then
                SendJSON(modJSON.ResultCodes.DirectoryNotFound, "Invalid folder path.")
                Exit Sub
            End If
        Next
        Dim pathIncrement As String = String.Empty
        Dim pathRemoved As String = String.Empty
        Dim newFolderName As String = String.Empty
        Dim strSql As String
        For Each pathPart As String In p
            newFolderName = pathPart
            ' For {"", "Docs", "2020"} the passes run as follows. Part "" gives pathRemoved "" and
            ' pathIncrement "". "Docs" gives "" and "Docs". "2020" gives "\Docs" and "Docs\2020".
            ' pathRemoved is the parent folder passed to createFolder2 and insertFolderIntoDB2,
            ' and newFolderName is the level being added.
            pathRemoved = IIf(String.IsNullOrEmpty(pathIncrement), pathIncrement, "\" & pathIncrement)
            pathIncrement = If(String.IsNullOrEmpty(pathIncrement), pathPart, pathIncrement & "\" & pathPart)

            Dim result As New modFMCore.folderExistsInfo
            ' The check uses the leading-backslash form "\" & pathIncrement. errMsg is declared
            ' outside this method and carries error text from the modFMCore calls into the log
            ' line below.
            If Not (modFMCore.folderExists(rootID, "\" & pathIncrement, True, FMPermissions.Read, True, result, errMsg)) Then
                SharedMain.ModuleLog("RootID: " & rootID & ", DirPath: " & pathRemoved & ", newDirectoryPath: " & pathIncrement & ", newFolderName: " & newFolderName, modLogging.SeverityLvl.DebugInfo)

                'Delete
                strSql = "DELETE FROM tblFMDirs WHERE RootID = " & rootID & " AND DirectoryPath = " & modData.SQLQuotes("\" & pathIncrement, modData.DBType.DBStringN) & ";"
                modData.ExecSQLNonQuery(strSql, 240)

                Dim createFolderResult As New modFMCore.createFolderError
                Dim insertFolderResult As New modFMCore.insertFolderError
                ' The AndAlso chain inserts a row only when the folder was created on disk and
                ' directoryExistsInDatabase2 finds no row for it. The log line runs only when that
                ' insert returns False. When createFolder2 fails, nothing is logged and the loop
                ' goes on to the next level.
                If (modFMCore.createFolder2(rootID, pathRemoved, newFolderName, True, createFolderResult, errMsg, True)) AndAlso Not modFMCore.directoryExistsInDatabase2(rootID, "\" & pathIncrement) AndAlso Not modFMCore.insertFolderIntoDB2(rootID, pathRemoved, newFolderName, , True, insertFolderResult, errMsg) Then
                    SharedMain.ModuleLog("CreateNewFolder (insertFolderIntoDB) Err: " & errMsg, modLogging.SeverityLvl.DebugInfo)
                End If
            End If
        Next

        ' Looks up the full path in the same leading-backslash form stored in DirectoryPath,
        ' within the requested root only.
        strSql = "SELECT DirID FROM tblFMDirs WHERE RootID = " & rootID & " AND DirectoryPath = " & modData.SQLQuotes(dirPath, modData.DBType.DBStringN) & ";"

        Dim dirID As Integer = modData.ExecSQLScalar(strSql, 240)
        SendJSON(modJSON.ResultCodes.Success, "Directory created", dirID)
    End Sub

    ''' <summary>
    ''' Resolves the root and the candidate to absolute paths and checks the prefix
    ''' case-insensitively. Adding a trailing separator to both keeps "C:\Root2\x\" from matching
    ''' base "C:\Root\". It also makes an empty relPath equal the root and pass. A Nothing rootDir
    ''' is treated as "", which makes the base the process's current directory. Any exception from
    ''' path resolution returns False.
    ''' </summary>
    Private Function IsInsideRoot(ByVal rootDir As String, ByVal relPath As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(Path.Combine(If(rootDir, String.Empty), "."))
            If Not basePath.EndsWith(Path.DirectorySeparatorChar) Then basePath &= Path.DirectorySeparatorChar
            Dim fullPath As String = Path.GetFullPath(Path.Combine(basePath, relPath))
            If Not fullPath.EndsWith(Path.DirectorySeparatorChar) Then fullPath &= Path.DirectorySeparatorChar
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps one-letter codes to log column names. An unknown orderBy returns "", so no ORDER BY is
    ''' added. The order code "a" or "d" appends a direction, and any other value leaves the
    ''' database default. For example, ("d", "d") gives " ORDER BY  DateTime desc".
    ''' </summary>
    Private Function getOrderByClause(ByVal orderBy As String, ByVal order As String) As String

        Dim result As String = ""
        Select Case orderBy
            Case "a"
                result = "Action"
            Case "d"
                result = "DateTime"
            Case "u"
                result = "LoginID"
            Case "p"
                result = "DirPath"
            Case "f"
                result = "FileName"
            Case Else
                Return ""
        End Select
        Select Case order
            Case "a"
                result = result & " asc"
            Case "d"
                result = result & " desc"
        End Select

        Return " ORDER BY  " & result

    End Function

    ''' <summary>
    ''' Adds the separator after every element, then cuts the text from its last separator onward.
    ''' {"a", "b"} with "," builds "a,b," and returns "a,b". Nothing or an empty array returns "".
    ''' arr is late-bound, so it needs a Length member and must be enumerable as strings.
    ''' </summary>
    Private Function ArrayToStr(ByVal arr As Object, ByVal seperator As String) As String

        Dim result As String = String.Empty
        Dim eachString As String
        If Not IsNothing(arr) _
            AndAlso arr.Length > 0 Then
            For Each eachString In arr
                result = result & eachString & seperator
            Next
        End If
        If Not String.IsNullOrEmpty(result) Then
            result = result.Remove(result.LastIndexOf(seperator))
        End If

        Return result

    End Function

    ''' <summary>
    ''' Splits by the separator into an array. Calling this with Nothing as input throws, because
    ''' Split is called on the string itself.
    ''' </summary>
    Private Function StrToArray(ByVal input As String, ByVal seperator As String) As Array

        Return input.Split(seperator)

    End Function

    ''' <summary>
    ''' Returns the first LoginID row found for the person, passed through NZInt with 0 as its
    ''' second argument. Friend scope lets other code in the assembly call it.
    ''' </summary>
    Friend Function GetLoginID(ByVal PersonID As Integer) As Integer

        Dim strSql As String
        strSql = "SELECT TOP 1 LoginID FROM tblCtcPersons WHERE PersonID = " & PersonID

        Return modData.NZInt(modData.ExecSQLScalar(strSql, 240), 0)

    End Function

    ''' <summary>
    ''' Updates the person and the role of Data.RoleID with the fields that Data holds; a field left
    ''' out is not changed. Only the person's own login or security group 3 may do this.
    ''' </summary>
    Private Sub UpdProfile(ByVal Data As Object)
        Dim strError As String = ""
        ' Fld returns Nothing when Data lacks the named property. Otherwise it returns NZStr of
        ' the value with "" as its second argument. So an omitted field reaches the update as
        ' Nothing, while a field that is present reaches it as a string.
        Dim Fld = Function(Name As String) As String
                      Return If(HasProperty(Data, Name), modData.NZStr(GetProperty(Data, Name, False), ""), Nothing)
                  End Function
        ' The permission check runs against the person behind RoleID before any write.
        ' _GetPersonID is given "" for its error text here, so any error text it sets is not
        ' reported at this point.
        Dim RoleID As Integer = modData.NZInt(Fld("RoleID"), 0)

        If Not HasPersonPermission(_GetPersonID(RoleID, "")) Then
            SendJSON(modJSON.ResultCodes.NoAccess, "You do not have permission to update this profile.", "", False, True)
            Exit Sub
        End If

        ' The return value is the sum of the person and role update results. Any total above 0 is
        ' reported as success, even when only one of the two parts changed. Otherwise strError is
        ' added to the failure message.
        If UpdatePersonRoleContact3(RoleID, Fld("Title"), Fld("FirstName"), Fld("MiddleName"), Fld("LastName"), Fld("Suffix"), Fld("DisplayName"), Fld("Sex"),
                                    Fld("BirthdayDD"), Fld("BirthdayMM"), Fld("BirthdayYY"), Fld("Remarks"), Fld("LoginID"), Fld("TemplateID"),
                                    Fld("Organisation"), Fld("Designation"), Fld("Department"), Fld("AddrP1"), Fld("AddrP2"), Fld("AddrP3"), Fld("AddrP4"), Fld("AddrP5"),
                                    Fld("City"), Fld("State"), Fld("Country"), Fld("PostalCode"), Fld("Tel1"), Fld("Tel2"), Fld("Fax"), Fld("Mobile"),
                                    Fld("Email1"), Fld("Email2"), Fld("Website1"), Fld("Website2"), Fld("InfoID"), strError) > 0 Then
            SendJSON(modJSON.ResultCodes.Success, "The profile was updated successfully.", "", False, True)
        Else
            SendJSON(modJSON.ResultCodes.Custom, "The profile was not updated. " & strError, "", False, True)
        End If
    End Sub

    ''' <summary>
    ''' Every field is Optional with a default of Nothing, so a caller can name only the fields it
    ''' supplies. The arguments are forwarded unchanged, in the same order, and the result is
    ''' returned as it is.
    ''' </summary>
    Private Overloads Function UpdatePersonRoleContact3(ByVal RoleID As Integer, _
                                             Optional ByVal Title As String = Nothing, _
                                             Optional ByVal FirstName As String = Nothing, _
                                             Optional ByVal MiddleName As String = Nothing, _
                                             Optional ByVal LastName As String = Nothing, _
                                             Optional ByVal Suffix As String = Nothing, _
                                             Optional ByVal DisplayName As String = Nothing, _
                                             Optional ByVal Sex As String = Nothing, _
                                             Optional ByVal BirthdayDD As String = Nothing, _
                                             Optional ByVal BirthdayMM As String = Nothing, _
                                             Optional ByVal BirthdayYY As String = Nothing, _
                                             Optional ByVal Remarks As String = Nothing, _
                                             Optional ByVal LoginID As String = Nothing, _
                                             Optional ByVal TemplateID As String = Nothing, _
                                             Optional ByVal Organisation As String = Nothing, _
                                             Optional ByVal Designation As String = Nothing, _
                                             Optional ByVal Department As String = Nothing, _
                                             Optional ByVal AddrP1 As String = Nothing, _
                                             Optional ByVal AddrP2 As String = Nothing, _
                                             Optional ByVal AddrP3 As String = Nothing, _
                                             Optional ByVal AddrP4 As String = Nothing, _
                                             Optional ByVal AddrP5 As String = Nothing, _
                                             Optional ByVal City As String = Nothing, _
                                             Optional ByVal State As String = Nothing, _
                                             Optional ByVal Country As String = Nothing, _
                                             Optional ByVal PostalCode As String = Nothing, _
                                             Optional ByVal Tel1 As String = Nothing, _
                                             Optional ByVal Tel2 As String = Nothing, _
                                             Optional ByVal Fax As String = Nothing, _
                                             Optional ByVal Mobile As String = Nothing, _
                                             Optional ByVal Email1 As String = Nothing, _
                                             Optional ByVal Email2 As String = Nothing, _
                                             Optional ByVal Website1 As String = Nothing, _
                                             Optional ByVal Website2 As String = Nothing, _
                                             Optional ByVal InfoID As String = Nothing, _
                                             Optional ByRef strError As String = Nothing) As Integer

        Dim iRet As Integer = _UpdatePersonRoleContact2(RoleID, _
                                                        Title, _
                                                        FirstName, _
                                                        MiddleName, _
                                                        LastName, _
                                                        Suffix, _
                                                        DisplayName, _
                                                        Sex, _
                                                        BirthdayDD, _
                                                        BirthdayMM, _
                                                        BirthdayYY, _
                                                        Remarks, _
                                                        LoginID, _
                                                        TemplateID, _
                                                        Organisation, _
                                                        Designation, _
                                                        Department, _
                                                        AddrP1, _
                                                        AddrP2, _
                                                        AddrP3, _
                                                        AddrP4, _
                                                        AddrP5, _
                                                        City, _
                                                        State, _
                                                        Country, _
                                                        PostalCode, _
                                                        Tel1, _
                                                        Tel2, _
                                                        Fax, _
                                                        Mobile, _
                                                        Email1, _
                                                        Email2, _
                                                        Website1, _
                                                        Website2, _
                                                        InfoID, _
                                                        strError)

        Return iRet

    End Function

    ''' <summary>
    ''' Splits the fields into two groups. Name, birthday, remarks, login and template go to
    ''' _UpdatePersonContact for the person behind RoleID. Organisation, address, phone, email, web
    ''' and InfoID go to _UpdateRoleContact for the role. Both calls share the same ByRef strError.
    ''' </summary>
    Private Function _UpdatePersonRoleContact2(ByVal RoleID As Integer, _
                                              ByVal Title As String, _
                                              ByVal FirstName As String, _
                                              ByVal MiddleName As String, _
                                              ByVal LastName As String, _
                                              ByVal Suffix As String, _
                                              ByVal DisplayName As String, _
                                              ByVal Sex As String, _
                                              ByVal BirthdayDD As String, _
                                              ByVal BirthdayMM As String, _
                                              ByVal BirthdayYY As String, _
                                              ByVal Remarks As String, _
                                              ByVal LoginID As String, _
                                              ByVal TemplateID As String, _
                                              ByVal Organisation As String, _
                                              ByVal Designation As String, _
                                              ByVal Department As String, _
                                              ByVal AddrP1 As String, _
                                              ByVal AddrP2 As String, _
                                              ByVal AddrP3 As String, _
                                              ByVal AddrP4 As String, _
                                              ByVal AddrP5 As String, _
                                              ByVal City As String, _
                                              ByVal State As String, _
                                              ByVal Country As String, _
                                              ByVal PostalCode As String, _
                                              ByVal Tel1 As String, _
                                              ByVal Tel2 As String, _
                                              ByVal Fax As String, _
                                              ByVal Mobile As String, _
                                              ByVal Email1 As String, _
                                              ByVal Email2 As String, _
                                              ByVal Website1 As String, _
                                              ByVal Website2 As String, _
                                              ByVal InfoID As String, _
                                              ByRef strError As String) As Integer

        Dim iRet As Integer

        iRet = _UpdatePersonContact(_GetPersonID(RoleID, strError), _
                                    Title, _
                                    FirstName, _
                                    MiddleName, _
                                    LastName, _
                                    Suffix, _
                                    DisplayName, _
                                    Sex, _
                                    BirthdayDD, _
                                    BirthdayMM, _
                                    BirthdayYY, _
                                    Remarks, _
                                    LoginID, _
                                    TemplateID, _
                                    strError)

        ' Adds the role update's result to the person update's, so the caller gets one combined
        ' count. The second and sixth arguments are always Nothing, so those role fields can never
        ' be set through this method.
        iRet += _UpdateRoleContact(RoleID, _
                                   Nothing, _
                                   Organisation, _
                                   Designation, _
                                   Department, _
                                   Nothing, _
                                   AddrP1, _
                                   AddrP2, _
                                   AddrP3, _
                                   AddrP4, _
                                   AddrP5, _
                                   City, _
                                   State, _
                                   Country, _
                                   PostalCode, _
                                   Tel1, _
                                   Tel2, _
                                   Fax, _
                                   Mobile, _
                                   Email1, _
                                   Email2, _
                                   Website1, _
                                   Website2, _
                                   InfoID, _
                                   strError)

        Return iRet

    End Function

#End Region

End Class
