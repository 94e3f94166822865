Partial Public Class JSON
    Implements System.Web.IHttpHandler, System.Web.SessionState.IReadOnlySessionState

    ''' <summary>
    ''' Deletes a folder or a file named by RootID, DirectoryPath and FileName, and answers through
    ''' SendJSON. The folder branch runs only when ItmType equals "folder" exactly, since Equals is
    ''' case-sensitive. Any other value, including a missing one read as "", is handled as a file.
    ''' </summary>
    Private Sub DeleteItem2(ByVal Data As Object)
        'Check permission before proceed with delete here.
        'NOTE: For the demo, permission checking is bypassed to allow any functions to run
        '      but for the real world, a proper permission checking need to be implemented here.
        If NZStr(Data.ItmType, "").Equals("folder") Then
            'This is a folder
            Dim delErrItem As New modFMCore.deleteFolderInfo
            ' folderDelete2 takes the parent path and the name separately. On failure it leaves
            ' the reason in delErrItem. errMsg, as it stands after the call, is quoted in several
            ' replies below.
            If folderDelete2(NZInt(Data.RootID, 0), NZStr(Data.DirectoryPath, ""), NZStr(Data.FileName, ""), True, delErrItem, errMsg) = True Then
                ModuleLog("DeleteItem(): The folder was deleted successfully.", SeverityLvl.DebugInfo, False, False)
                SendJSON(ResultCodes.Success, "The folder was deleted successfully.", "", False, True)
                Exit Sub
            Else
                'Check the error object, determine what to do from here.
                Select Case delErrItem
                    ' A folder that has no database record is reported with the same Success reply
                    ' as a direct success.
                    Case modFMCore.deleteFolderInfo.FolderDoesNotExistInDatabase
                        'Folder is on disk but has no record in the database, consider successful (as DeleteItem does).
                        ModuleLog("DeleteItem(): The folder was deleted successfully.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(ResultCodes.Success, "The folder was deleted successfully.", "", False, True)
                        Exit Sub
                    Case modFMCore.deleteFolderInfo.FolderIsNotEmpty
                        ModuleLog("DeleteItem(): Delete failed, the folder you are trying to delete is not empty. Please delete the folder contents before deleting the folder.", SeverityLvl.DebugInfo, False, False)
                        ' Each code is 10000 plus Val of a decimal string, converted to
                        ' ResultCodes, which rounds to a whole value. For example, Val("1.1") is
                        ' 1.1, 10000 + 1.1 = 10001.1, and the conversion gives 10001.
                        SendJSON(CType(10000 + Val("1.1"), ResultCodes), "Delete failed, the folder you are trying to delete is not empty. Please delete the folder contents before deleting the folder.", "", False, True)
                        Exit Sub
                    Case modFMCore.deleteFolderInfo.NotEnoughPermission
                        ModuleLog("DeleteItem(): Delete failed, you do not have enough permission to delete this folder.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(CType(10000 + Val("1.2"), ResultCodes), "Delete failed, you do not have enough permission to delete this folder.", "", False, True)
                        Exit Sub
                    Case modFMCore.deleteFolderInfo.FolderDoesNotExistInDatabase
                        'Disk Directory prior to DB... A directory exists, but there is nothing that said it's there.
                        'AJAX call that was going to create a Directory in the Database sees an existing one...
                        'REF: UpdatePermission(Data As Object)
                        'Resume delete operation
                        Exit Select
                    ' The log line and the reply carry the same detail: errMsg plus the RootID,
                    ' DirectoryPath and folder name read from Data.
                    Case modFMCore.deleteFolderInfo.FolderDoesNotExistPhysically
                        ModuleLog("DeleteItem(): FolderDoesNotExistPhysically in deleteFolder.aspx.vb ->btnDelete_Click() : " & errMsg & ", RootID=" & NZInt(Data.RootID, 0) & ", DirectoryPath=" & NZStr(Data.DirectoryPath, "") & ", Folder=" & NZStr(Data.FileName, "") & ".", SeverityLvl.DebugInfo, False, False)
                        SendJSON(CType(10000 + Val("1.3"), ResultCodes), "FolderDoesNotExistPhysically in deleteFolder.aspx.vb ->btnDelete_Click() : " & errMsg & ", RootID=" & NZInt(Data.RootID, 0) & ", DirectoryPath=" & NZStr(Data.DirectoryPath, "") & ", Folder=" & NZStr(Data.FileName, "") & ".", "", False, True)
                        Exit Sub
                    ' errMsg is shown in single quotes here and in the Undefined case. The two
                    ' differ only in the decimal string used for the code.
                    Case modFMCore.deleteFolderInfo.ErrorWhenUpdatingDatabase
                        ModuleLog("DeleteItem(): Delete failed, error returned was '" & errMsg & "'. Please try again.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(CType(10000 + Val("1.4"), ResultCodes), "Delete failed, error returned was '" & errMsg & "'. Please try again.", "", False, True)
                        Exit Sub
                    Case modFMCore.deleteFolderInfo.Undefined
                        ModuleLog("DeleteItem(): Delete failed, error returned was '" & errMsg & "'. Please try again.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(CType(10000 + Val("1.5"), ResultCodes), "Delete failed, error returned was '" & errMsg & "'. Please try again.", "", False, True)
                        Exit Sub
                End Select
            End If
        Else
            'This is a file.
            Dim delErrItem As New modFMCore.deleteFileInfo
            'Verify file object is exist:
            If Not fileExists(NZInt(Data.RootID, 0), IO.Path.Combine(NZStr(Data.DirectoryPath, ""), NZStr(Data.FileName, "")), True) Then
                ' The combined path is checked before fileDelete2 runs, so a file missing up front
                ' gets FileDeleteFailed_FileDoesNotExists. Only DirectoryPath is logged, not the
                ' file name.
                ModuleLog("DeleteItem(): The file you are trying to delete does not exists. Path: " & NZStr(Data.DirectoryPath, ""), SeverityLvl.DebugInfo, False, False)
                SendJSON(ResultCodes.FileDeleteFailed_FileDoesNotExists, "The file you are trying to delete does not exists.", "", False, True)
                Exit Sub
            End If
            ' IO.Path.Combine is used only for the existence check. fileDelete2 receives the
            ' directory and the name as separate values.
            If fileDelete2(NZInt(Data.RootID, 0), NZStr(Data.DirectoryPath, ""), NZStr(Data.FileName, ""), True, delErrItem, errMsg) = True Then
                ModuleLog("DeleteItem(): The file was deleted successfully.", SeverityLvl.DebugInfo, False, False)
                SendJSON(ResultCodes.Success, "The file was deleted successfully.", "", False, True)
                Exit Sub
            Else
                Select Case delErrItem
                    ' FileDoesNotExist is reported by fileDelete2 itself, after the earlier check
                    ' has passed, and it gets the code built from "2.1".
                    Case modFMCore.deleteFileInfo.FileDoesNotExist
                        'Log file does not exists
                        ModuleLog("DeleteItem(): The file you are trying to delete does not exists.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(CType(10000 + Val("2.1"), ResultCodes), "The file you are trying to delete does not exists.", "", False, True)
                        Exit Sub
                    Case modFMCore.deleteFileInfo.NotEnoughPermission
                        'Log error, not enough permission
                        ModuleLog("DeleteItem(): Delete failed, you do not have enough permission to delete this file.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(CType(10000 + Val("2.2"), ResultCodes), "Delete failed, you do not have enough permission to delete this file.", "", False, True)
                        Exit Sub
                    Case modFMCore.deleteFileInfo.ParentDirDoesNotExist
                        'Log error, parent dir does not exists.
                        ModuleLog("DeleteItem(): Delete failed, the folder '<b>" & NZStr(Data.DirectoryPath, "") & "</b>' does not exist.", SeverityLvl.DebugInfo, False, False)
                        ' DirectoryPath is wrapped in <b> tags in both the log and the reply, so
                        ' the message text carries HTML markup.
                        SendJSON(CType(10000 + Val("2.3"), ResultCodes), "Delete failed, the folder '<b>" & NZStr(Data.DirectoryPath, "") & "</b>' does not exist.", "", False, True)
                        Exit Sub
                    Case modFMCore.deleteFileInfo.Undefined
                        ModuleLog("DeleteItem(): Delete failed, error returned was '" & errMsg & "'. Please try again.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(CType(10000 + Val("2.4"), ResultCodes), "Delete failed, error returned was '" & errMsg & "'. Please try again.", "", False, True)
                        Exit Sub
                    ' Any delErrItem value not listed above gets the code built from "2.5", with
                    ' errMsg quoted as in the Undefined case.
                    Case Else
                        ModuleLog("DeleteItem(): Delete failed, error returned was '" & errMsg & "'. Please try again.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(CType(10000 + Val("2.5"), ResultCodes), "Delete failed, error returned was '" & errMsg & "'. Please try again.", "", False, True)
                        Exit Sub
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks getDirectoryPermissions2 for the rights on RootID and DirectoryPath, then replies with
    ''' the raw values of keys "4", "3", "2", "1" and "5", joined by Chr(149) in that order.
    ''' UpdatePermission writes these same five keys.
    ''' </summary>
    Private Sub GetUserPermission(ByVal Data As Object)
        Dim hasEditRight As Boolean = False
        Dim hasSecurityRight As Boolean = False
        Dim hasViewRight As Boolean = False
        Dim hasShareRight As Boolean = False
        Dim hasAddRight As Boolean = False
        Dim intDirPermission As modFMCore.getDirectoryPermissionInfo
        Dim lstPermission As Hashtable = Nothing
        Dim myDirectoryPath As String = String.Empty
        ' If DirectoryPath is absent, the empty path is queried.
        If HasProperty(Data, "DirectoryPath") = True Then
            myDirectoryPath = NZStr(Data.DirectoryPath, "")
        End If
        intDirPermission = modFMCore.getDirectoryPermissionInfo.Undefined
        If getDirectoryPermissions2(NZInt(Data.RootID, 0), myDirectoryPath, lstPermission, intDirPermission, errMsg) = True Then
            'Get current permission for the selected folder
            If lstPermission.Item("4") = "Y" Then hasViewRight = True
            ' A flag becomes True only for the exact value "Y". Any other value, or a key that is
            ' absent, leaves it False.
            If lstPermission.Item("3") = "Y" Then hasAddRight = True
            If lstPermission.Item("2") = "Y" Then hasEditRight = True
            If lstPermission.Item("1") = "Y" Then hasSecurityRight = True
            If lstPermission.Item("5") = "Y" Then hasShareRight = True
        End If


        'Build Kendo response
        SendJSON(ResultCodes.Success, "", lstPermission.Item("4") & Chr(149) & lstPermission.Item("3") & Chr(149) & lstPermission.Item("2") & Chr(149) & lstPermission.Item("1") & Chr(149) & lstPermission.Item("5"), False, True)
    End Sub

    ''' <summary>
    ''' Returns one Val/Txt table. Each login gives {UserName} with its DispName, and each security
    ''' group gives {SecGroupName} with its own name. For example, a group Staff gives Val "{Staff}"
    ''' and Txt "Staff". UNION drops rows that are exact duplicates. Data is not read.
    ''' </summary>
    Private Sub GetPermissionGroupsNPersons(ByVal Data As Object)
        Dim sSql As String = String.Empty
        Dim sTbl As System.Data.DataTable = Nothing

        sSql = "SELECT '{'+UserName+'}' AS 'Val', DispName AS 'Txt' FROM tblSecLogins UNION SELECT '{'+SecGroupName+'}', SecGroupName FROM tblSecGroups"
        'Get results
        ExecSQLDR(sSql, sTbl, 240, False, "")

        ' The table is wrapped in JSONRetTbl and stored as the Tbl member of an ExpandoObject.
        ' SendJSON_Dynamic sends that object as the payload.
        Dim oDocument As Object = New System.Dynamic.ExpandoObject()
        oDocument.Tbl = New JSONRetTbl(sTbl, False)

        SendJSON_Dynamic(ResultCodes.Success, "Retrieved groups and persons successful", oDocument, False, True)
    End Sub

    ''' <summary>
    ''' Returns the Permission and Target rows stored for one RootID and DirectoryPath. NZInt means
    ''' RootID is always an integer in the SQL, 0 when unreadable. The path goes through SQLQuotes
    ''' as a Unicode string.
    ''' </summary>
    Private Sub GetFolderPermissions(ByVal Data As Object)
        Dim sSql As String = String.Empty
        Dim sTbl As System.Data.DataTable = Nothing
        Dim myRootID As Integer = NZInt(Data.RootID, 0)
        Dim myDirectoryPath As String = String.Empty
        ' An absent DirectoryPath queries the rows stored under an empty path.
        If HasProperty(Data, "DirectoryPath") = True Then
            myDirectoryPath = NZStr(Data.DirectoryPath, "")
        Else
            myDirectoryPath = ""
        End If

        'Get permission for selected folder
        sSql = "SELECT Permission, Target FROM tblFMDirectoriesPermission WHERE RootID=" & myRootID & " AND DirectoryPath=" & SQLQuotes(myDirectoryPath, DBType.DBStringN)
        'Get results
        ExecSQLDR(sSql, sTbl, 240, False, "")

        Dim oDocument As Object = New System.Dynamic.ExpandoObject()
        oDocument.Tbl = New JSONRetTbl(sTbl, False)

        SendJSON_Dynamic(ResultCodes.Success, "Folder permission for RootID: " & myRootID & " and directory path: " & myDirectoryPath, oDocument, False, True)
    End Sub

    ''' <summary>
    ''' Turns the arrays SecPerm, ViewPerm, AddPerm, SharePerm and EditPerm into ";"-joined target
    ''' lists and widens them with AppendTarget. It then saves them through
    ''' updateDirectoryPermissions under keys "1" to "5". ApplyAll is converted with CBool and
    ''' passed on as well.
    ''' </summary>
    Private Sub UpdatePermission(ByVal Data As Object)
        Dim sSecPerm As String = String.Empty
        Dim sViewPerm As String = String.Empty
        Dim sAddPerm As String = String.Empty
        Dim sEditPerm As String = String.Empty
        Dim sSharePerm As String = String.Empty
        sSecPerm = ArrayToStr(Data.SecPerm, ";")
        sViewPerm = ArrayToStr(Data.ViewPerm, ";")
        sAddPerm = ArrayToStr(Data.AddPerm, ";")
        sSharePerm = ArrayToStr(Data.SharePerm, ";")
        sEditPerm = ArrayToStr(Data.EditPerm, ";")

        ' The order matters. Security targets are added to edit, share and view first. Then edit,
        ' which now also holds the security targets, and add are folded into view. For example,
        ' with Sec "A", Edit "B", Add "C" and View "D": edit becomes "B;A", and view becomes
        ' "D;A", then "D;A;B", then "D;A;B;C". A list that starts empty stays empty.
        AppendTarget(sEditPerm, sSecPerm)
        AppendTarget(sSharePerm, sSecPerm) '-- remove duplicated folderName in Share Permission window
        AppendTarget(sViewPerm, sSecPerm)


        AppendTarget(sViewPerm, sEditPerm)
        AppendTarget(sViewPerm, sAddPerm)

        ' The keys match those read by GetUserPermission. "1" holds security, "2" edit, "3" add,
        ' "4" view and "5" share.
        Dim lstPermission As New Hashtable
        lstPermission.Add("1", sSecPerm)
        lstPermission.Add("2", sEditPerm)
        lstPermission.Add("3", sAddPerm)
        lstPermission.Add("4", sViewPerm)
        lstPermission.Add("5", sSharePerm)

        Dim intDirPermission As New modFMCore.updateDirectoryPermissionInfo
        'Attempt to add permission into database
        Dim myDirectoryPath As String = String.Empty
        If HasProperty(Data, "DirectoryPath") = True Then
            myDirectoryPath = NZStr(Data.DirectoryPath, "")
        Else
            myDirectoryPath = ""
        End If
        ' On failure, intDirPermission selects the reply code. errMsg, as it stands after the
        ' call, appears in the Undefined reply and the unlisted ones.
        If updateDirectoryPermissions(NZInt(Data.RootID, 0), myDirectoryPath, True, lstPermission, intDirPermission, errMsg, CBool(Data.ApplyAll)) = True Then
            'Update success, save success.

            SendJSON(ResultCodes.Success, "Permissions updated successfully.", "", False, True)
        Else
            'Update failed, save unsuccessful.
            Select Case intDirPermission
                Case modFMCore.updateDirectoryPermissionInfo.DirDoesNotExistInDatabase
                    ModuleLog("UpdatePermission(): The folder you are trying to edit no longer exists.", SeverityLvl.DebugInfo, False, False)
                    SendJSON(ResultCodes.EditPermissionFailed_DirectoryDoesNotExistInDB, "The folder you are trying to edit no longer exists.", "", False, True)
                Case modFMCore.updateDirectoryPermissionInfo.NoPermission
                    ModuleLog("UpdatePermission(): You do not have enough permission to edit this folder's security settings.", SeverityLvl.DebugInfo, False, False)
                    SendJSON(ResultCodes.EditPermissionFailed_NoPermission, "You do not have enough permission to edit this folder's security settings.", "", False, True)
                Case modFMCore.updateDirectoryPermissionInfo.Undefined
                    ModuleLog("UpdatePermission():Updating permissions failed, error returned was '" & errMsg & "'.", SeverityLvl.DebugInfo, False, False)
                    ModuleLog("UpdatePermission(): Updating permissions failed, error returned was '" & errMsg & "'.", SeverityLvl.DebugInfo, False, False)
                    SendJSON(ResultCodes.EditPermissionFailed_Undefined, "Updating permissions failed, error returned was '" & errMsg & "'.", "", False, True)
                ' A result not listed above is reported as
                ' EditPermissionFailed_ErrorWithUnderlyingOS, with errMsg in the reply.
                Case Else
                    ModuleLog("UpdatePermission(): Updating permissions failed, error returned was '" & errMsg & "'." & errMsg, SeverityLvl.DebugInfo, False, False)
                    ModuleLog("UpdatePermission(): Updating permissions failed, error returned was '" & errMsg & "'.", SeverityLvl.DebugInfo, False, False)
                    SendJSON(ResultCodes.EditPermissionFailed_ErrorWithUnderlyingOS, "Updating permissions failed, error returned was '" & errMsg & "'.", "", False, True)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Adds to sel each ";"-separated name in target that sel does not already hold, comparing
    ''' without regard to case. For example, sel "A;B" and target "b;C" give "A;B;C". If either
    ''' string is empty, sel is left unchanged.
    ''' </summary>
    Private Sub AppendTarget(ByRef sel As String, ByVal target As String)
        If Not String.IsNullOrEmpty(sel) AndAlso Not String.IsNullOrEmpty(target) Then
            ' selArr is taken once on entry, so each target name is compared only with the entries
            ' sel had before this call.
            Dim selArr() As String = sel.Split(";")
            Dim targetArr() As String = Nothing
            Dim tg As String = String.Empty
            If target.Contains(";") Then
                targetArr = target.Split(";")
                For Each aTg As String In targetArr
                    For Each aSec In selArr
                        ' tg keeps the name only when the inner loop finds no match. A match
                        ' clears tg and ends that loop, so the name is skipped.
                        If StrComp(aTg, aSec, CompareMethod.Text) <> 0 Then
                            tg = aTg
                        Else
                            tg = String.Empty
                            Exit For
                        End If
                    Next
                    If Not String.IsNullOrEmpty(tg) Then
                        sel = sel & ";" & tg
                    End If
                Next
            Else
                ' A target without ";" is handled as a single name, with the same match-then-skip
                ' rule.
                For Each aSec In selArr
                    If StrComp(target, aSec, CompareMethod.Text) <> 0 Then
                        tg = target
                    Else
                        tg = String.Empty
                        Exit For
                    End If
                Next
                If Not String.IsNullOrEmpty(tg) Then
                    sel = sel & ";" & tg
                End If
            End If
        End If
        '--------------------------------- ENHANCE FOR DUPPLICATED FOLDERNAME
    End Sub
    ''' <summary>
    ''' Copies the uploaded file at TempAbsPath over AbsPath, or to AbsPath if nothing is there yet,
    ''' then logs the action and replies Success. AbsPath must resolve under the root of RootID, and
    ''' TempAbsPath under the temp directory. Otherwise an UnauthorizedAccessException is thrown and
    ''' no reply is sent from here.
    ''' </summary>
    Private Sub ReplaceFile(ByVal Data As Object)
        '---------------------------------------------------
        'Sanitize abs path and file name:
        '---------------------------------------------------
        Dim sRelPath = Replace(NZStr(Data.AbsPath, ""), modFMCore.GetRootDir(NZInt(Data.RootID, 0)), "", 1, 1)  '-- replace rootPath by empty
        ' The first occurrence of the root directory is removed, and the rest is split at the last
        ' backslash. For example, root "C:\Files" and AbsPath "C:\Files\Docs\a.txt" give
        ' "\Docs\a.txt", so the file name is "a.txt" and the folder is "\Docs". Both are used only
        ' for LogAction.
        Dim intLastBackslash As Integer = sRelPath.LastIndexOf("\")      '-- find old folder position
        Dim sFileName = sRelPath.Substring(intLastBackslash + 1) '-- The file name after the backslash (\)
        Dim sFolder = sRelPath.Substring(0, intLastBackslash)  '-- folder
        ' Both paths are checked before any copy, so a rejected request leaves the disk unchanged.
        If Not IsPathUnderRoot(modFMCore.GetRootDir(NZInt(Data.RootID, 0)), NZStr(Data.AbsPath, "")) Then
            Throw New UnauthorizedAccessException("The target file is outside of the root folder.")
        End If
        If Not IsPathUnderRoot(modFMCore.GetTempDir(), NZStr(Data.TempAbsPath, "")) Then
            Throw New UnauthorizedAccessException("The uploaded file is outside of the temp folder.")
        End If
        ' An existing file is overwritten, and the "XF" entry is written only when LogDelete is
        ' on. Otherwise Copy is called without overwrite.
        If System.IO.File.Exists(NZStr(Data.AbsPath, "")) Then
            System.IO.File.Copy(NZStr(Data.TempAbsPath, ""), NZStr(Data.AbsPath, ""), True)
            If SharedMain.LogDelete Then
                LogAction(NZInt(Data.RootID, 0), sFolder, sFileName, "XF", "Replaced by uploaded file with same name.")
            End If
        Else
            System.IO.File.Copy(NZStr(Data.TempAbsPath, ""), NZStr(Data.AbsPath, ""))
        End If
        ' The "U" entry is written in both cases when LogUpload is on.
        If SharedMain.LogUpload Then
            LogAction(NZInt(Data.RootID, 0), sFolder, sFileName, "U", "Replaced existing file with same name.")
        End If
        SendJSON(ResultCodes.Success, "Replaced existing file with same name.", "", False, True)
    End Sub
    ''' <summary>
    ''' Tells whether candidate resolves to a location inside rootDir. GetFullPath resolves "." and
    ''' ".." segments first. An empty candidate is rejected, and an empty rootDir stands for the
    ''' current directory.
    ''' </summary>
    Private Function IsPathUnderRoot(ByVal rootDir As String, ByVal candidate As String) As Boolean
        If String.IsNullOrEmpty(candidate) Then Return False
        Dim fullRoot As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(rootDir), ".", rootDir))
        ' The trailing separator keeps a sibling directory from matching. With root "C:\Files",
        ' the candidate "C:\Files2\x" does not start with "C:\Files\".
        If Not fullRoot.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            fullRoot &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim fullCandidate As String = System.IO.Path.GetFullPath(candidate)
        ' The prefix test ignores case, so "c:\files\a.txt" counts as under "C:\Files".
        Return fullCandidate.StartsWith(fullRoot, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
