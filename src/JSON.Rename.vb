' Renames one file or folder inside a root. The core move routine is called with the same root and
' directory on both sides, so only the name changes. RenameItem reads RootID, DirectoryPath,
' OldName, NewName and ItmType from a late-bound request object, with NZStr and NZInt supplying
' defaults. Folders go straight to folderMove. Files are first checked with fileExists and then
' passed to fileMove. Each failure result from the move call is logged and mapped to one JSON
' reply. The errMsg field is handed to the move call, and its text is later read back into the
' failure messages.
Imports System.Web
Imports System.IO
Imports System.Drawing.Imaging
Imports JsonFx.Json
Imports iFileManager.modFrameworkCore
Imports System.Drawing

Partial Public Class JSON
    Implements System.Web.IHttpHandler, System.Web.SessionState.IReadOnlySessionState

    ' Error message last handed back by one of the called modules.
    Public errMsg As String


#Region "FileSystem Actions"
    'Rename root item
    Private Sub RenameItem(ByVal Data As Object)

        ' The comparison with "folder" is case-sensitive. Any other value, including a missing one
        ' that NZStr turns into "", takes the file branch.
        If NZStr(Data.ItmType, "").Equals("folder") = True Then
            'Rename folder

            Dim moveFolderRes As moveFolderInfo

            ' Source and destination get the same root and directory, so only the name changes.
            ' The move therefore acts as a rename within one folder.
            ' Every outcome below sends exactly one JSON reply and returns at once.
            If modFMCore.folderMove(NZInt(Data.RootID, 0), NZStr(Data.DirectoryPath, ""),
                                    NZStr(Data.OldName, ""), NZInt(Data.RootID, 0),
                                    NZStr(Data.DirectoryPath, ""), NZStr(Data.NewName, ""),
                                    True, moveFolderRes, errMsg) Then
                ' This reply and every reply below end the request handling for this item. Nothing
                ' after the Select runs once a reply is sent.
                SendJSON(ResultCodes.Success, "The folder was renamed successfully.", "", False, True)
                Return
            Else
                'Renaming failed
                Select Case moveFolderRes
                    ' None of the folder failure cases retries or rolls anything back. Each logs
                    ' at DebugInfo and reports the moveFolderInfo value to the client as a numeric
                    ' code.
                    Case moveFolderInfo.DestinationParentFolderDoesNotExist
                        SharedMain.ModuleLog("RenameItem(): The parent folder of the folder you are trying to rename does not exist.", SeverityLvl.DebugInfo, False, False)
                        ' Val reads the suffix with "." in every culture; 10000 + Val("2.1") is
                        ' 10002.1, sent as the Integer code 10002 (2.6 to 2.8 give 10003). The
                        ' suffixes 2.1 to 2.8 mean the same kind of failure in the folder and file
                        ' branches.
                        SendJSON(10000 + Val("2.1"), "The parent folder of the folder you are trying to rename does not exist.", "", False, True)
                        Return
                    ' NewName is put into both the log line and the reply text as received, after
                    ' NZStr maps a null to "".
                    Case moveFolderInfo.DestinationFolderExists
                        SharedMain.ModuleLog("RenameItem(): The folder '" & NZStr(Data.NewName, "") & "' already exists, please try a different name.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.2"), "The folder '" & NZStr(Data.NewName, "") & "' already exists, please try a different name.", "", False, True)
                        Return
                    Case moveFolderInfo.NoPermissionToDestinationParentFolder
                        SharedMain.ModuleLog("RenameItem(): You do not have enough permission to rename the folder.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.3"), "You do not have enough permission to rename the folder.", "", False, True)
                        Return
                    Case moveFolderInfo.NoPermissionToSourceFolder
                        SharedMain.ModuleLog("RenameItem(): You do not have enough permission to rename this folder.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.4"), "You do not have enough permission to rename this folder.", "", False, True)
                        Return
                    Case moveFolderInfo.SourceFolderDoesNotExist
                        SharedMain.ModuleLog("RenameItem(): The folder you are trying to rename does not exist.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.5"), "The folder you are trying to rename does not exist.", "", False, True)
                        Return
                    ' This is the only folder failure logged at ErrorNotify rather than DebugInfo.
                    ' It shares the "2.8" code with Case Else, so the client can tell the two
                    ' apart only by the message text.
                    Case moveFolderInfo.ErrorWhenUpdatingDatabase
                        SharedMain.ModuleLog("RenameItem(): The folder was renamed, but its database records could not be updated: " & errMsg, SeverityLvl.ErrorNotify, False, False)
                        SendJSON(10000 + Val("2.8"), "The folder was renamed, but its database records could not be updated: " & errMsg, "", False, True)
                        Return
                    Case moveFolderInfo.Undefined
                        ' Undefined and Case Else both pass errMsg back to the browser.
                        SharedMain.ModuleLog("RenameItem(): Renaming failed, error returned was '" & errMsg & "'.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.6"), "Renaming failed, error returned was '" & errMsg & "'.", "", False, True)
                        Return
                    ' A name that folderMove rejects for its characters is reported here. No
                    ' character check is made before the call.
                    Case moveFolderInfo.InvalidCharacters
                        SharedMain.ModuleLog("RenameItem(): Folder contains invalid characters.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.7"), "Folder contains invalid characters.", "", False, True)
                        Return
                    ' This catches any moveFolderInfo value not listed above, so every failed
                    ' folderMove still produces a reply.
                    Case Else
                        SharedMain.ModuleLog("RenameItem(): Renaming failed, error returned was '" & errMsg & "'.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.8"), "Renaming failed, error returned was '" & errMsg & "'.", "", False, True)
                        Return
                End Select
            End If


        Else
            'Rename file

            Dim moveFileRes As moveFileInfo

            ' Only the file branch checks for the source before moving. For example, RootID 3,
            ' DirectoryPath "docs" and OldName "a.txt" are checked as root 3, path "docs\a.txt" on
            ' Windows. If DirectoryPath is "", Path.Combine yields just OldName. If OldName is a
            ' rooted path, Path.Combine drops DirectoryPath.
            If fileExists(NZInt(Data.RootID, 0), Path.Combine({NZStr(Data.DirectoryPath, ""), NZStr(Data.OldName, "")}), True) = False Then
                ' The log records the root and the combined path that was looked up. The reply
                ' itself does not include the path.
                SharedMain.ModuleLog("RenameItem(): RootID: " & NZInt(Data.RootID, 0) & ", Path: " & Path.Combine({NZStr(Data.DirectoryPath, ""), NZStr(Data.OldName, "")}), SeverityLvl.ErrorNotify, False, False)
                ' This reply sends the whole number 10002, with no suffix.
                SendJSON(10002, "The file you are trying to rename does not exists.", "", False, True)
                Return
            End If

            ' Same argument layout as folderMove. With the example above, the call becomes
            ' fileMove(3, "docs", "a.txt", 3, "docs", "b.txt", True, ...).
            If modFMCore.fileMove(NZInt(Data.RootID, 0), NZStr(Data.DirectoryPath, ""),
                                  NZStr(Data.OldName, ""), NZInt(Data.RootID, 0),
                                  NZStr(Data.DirectoryPath, ""), NZStr(Data.NewName, ""),
                                  True, moveFileRes, errMsg) Then
                SendJSON(ResultCodes.Success, "The file was renamed successfully.", "", False, True)
                Return
            Else
                'Renaming failed
                Select Case moveFileRes
                    ' These cases mirror the folder codes. The file result has no database case
                    ' here, so any such value falls through to Case Else and is sent with the "2.8" code (10003).
                    Case moveFileInfo.DestinationDirDoesNotExist
                        ' From here on, the file cases repeat the folder replies with file wording
                        ' and the same suffixes, so a client can read the code the same way for
                        ' both item types.
                        SharedMain.ModuleLog("RenameItem(): The parent folder of the file you are trying to rename does not exist.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.1"), "The parent folder of the file you are trying to rename does not exist.", "", False, True)
                        Return
                    Case moveFileInfo.DestinationFileExists
                        ' Returned when NewName already names a file in the same directory.
                        SharedMain.ModuleLog("RenameItem(): The file '" & NZStr(Data.NewName, "") & "' already exists, please try a different name.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.2"), "The file '" & NZStr(Data.NewName, "") & "' already exists, please try a different name.", "", False, True)
                        Return
                    ' Permission on the target directory and on the source file are reported as
                    ' separate codes, 2.3 and 2.4.
                    Case moveFileInfo.NoPermissionToDestinationDir
                        SharedMain.ModuleLog("RenameItem(): You do not have enough permission to rename the file.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.3"), "You do not have enough permission to rename the file.", "", False, True)
                        Return
                    Case moveFileInfo.NoPermissionToSourceFile
                        SharedMain.ModuleLog("RenameItem(): You do not have enough permission to access the file you are trying to rename.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.4"), "You do not have enough permission to access the file you are trying to rename.", "", False, True)
                        Return
                    ' This case is still possible after the fileExists check passed, if fileMove
                    ' itself reports the source as missing.
                    Case moveFileInfo.SourceFileDoesNotExist
                        SharedMain.ModuleLog("RenameItem(): The file you are trying to rename does not exist.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.5"), "The file you are trying to rename does not exist.", "", False, True)
                        Return
                    ' The error text comes from whatever fileMove left in errMsg.
                    Case moveFileInfo.Undefined
                        SharedMain.ModuleLog("RenameItem(): Renaming failed, error returned was '" & errMsg & "'.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.6"), "Renaming failed, error returned was '" & errMsg & "'.", "", False, True)
                        Return
                    ' As with folders, invalid characters in NewName are detected only by
                    ' fileMove.
                    Case moveFileInfo.InvalidCharacters
                        SharedMain.ModuleLog("RenameItem(): File contains invalid characters.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.7"), "File contains invalid characters.", "", False, True)
                        Return
                    ' This catches every moveFileInfo value not listed above, so each failed
                    ' fileMove still ends with one reply.
                    Case Else
                        SharedMain.ModuleLog("RenameItem(): Renaming failed, error returned was '" & errMsg & "'.", SeverityLvl.DebugInfo, False, False)
                        SendJSON(10000 + Val("2.8"), "Renaming failed, error returned was '" & errMsg & "'.", "", False, True)
                        Return
                End Select
            End If

        End If


    End Sub 'RenameItem

#End Region

End Class
