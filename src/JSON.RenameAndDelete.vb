' Handles the rename and delete actions of this JSON handler for both folders and files. The class
' is an IHttpHandler that gets read-only access to session state through IReadOnlySessionState.
' Each action takes a late-bound request object, and its ItmType picks the folder or file branch.
' Each branch calls one modFMCore routine, which returns a Boolean and reports why it failed
' through a result value and errMsg. The code then logs through SharedMain.ModuleLog and answers
' with modJSON.SendJSON, building most failure codes as 10000 plus a small decimal read by Val.
' Both file branches first check that the source file exists, and they stop early with an error
' response when it does not.
Imports System.Web
Imports System.Web.SessionState

Imports iFileManager.modData
Imports iFileManager.modJSON
Partial Public Class JSON
    Implements IHttpHandler, IReadOnlySessionState

#Region "Rename Directory/File"
    ''' <summary>
    ''' Renames an item in place by calling the move routines with the same RootID and DirectoryPath
    ''' as both source and destination, so only OldName changes to NewName. Data is late-bound, so
    ''' ItmType, RootID, DirectoryPath, OldName and NewName are resolved on it at run time.
    ''' </summary>
    Private Sub RenameItem2(ByVal Data As Object)
        ' String.Equals is an ordinal, case-sensitive comparison, so only the exact text "folder"
        ' takes this branch. Any other value, such as "Folder" or the "" fallback, is handled as a
        ' file.
        If NZStr(Data.ItmType, "").Equals("folder") Then
            Dim moveResult As New modFMCore.moveFolderInfo
            ' Resets the result to Nothing, the default value of its type, so the Select below
            ' sees that value if folderMove2 does not set it.
            moveResult = Nothing
            Dim OldDir As String = ""
            Dim NewDir As String = ""
            If HasProperty(Data, "OldDir") Then OldDir = NZStr(Data.OldDir, "")
            If HasProperty(Data, "NewDir") Then NewDir = NZStr(Data.NewDir, "")

            ' The Boolean return chooses between the success reply and the failure mapping below.
            ' On failure, moveResult and errMsg supply the reason and the text that the messages
            ' include.
            If modFMCore.folderMove2(NZInt(Data.RootID, 0), NZStr(Data.DirectoryPath, ""), NZStr(Data.OldName, ""), NZInt(Data.RootID, 0), NZStr(Data.DirectoryPath, ""), NZStr(Data.NewName, ""),
                                   True, moveResult, errMsg) Then
                modJSON.SendJSON(ResultCodes.Success, "The folder was renamed successfully.", "", False, True)

            Else
                ' Each failure result becomes one log line and one reply. 10002.6, 10002.7 and
                ' 10002.8 all round up to 10003, so Undefined, InvalidCharacters, the database
                ' case and Case Else send 10003.
                Select Case moveResult
                    Case modFMCore.moveFolderInfo.DestinationParentFolderDoesNotExist
                        SharedMain.ModuleLog("RenameItem(): The parent folder of the folder you are trying to rename does not exist.", modLogging.SeverityLvl.DebugInfo, False, False)
                        ' Val reads "2.1" with "." as the decimal separator in every culture, so
                        ' 10000 + Val("2.1") is 10002.1. Converting to the enum rounds it to 10002,
                        ' so the "2.1" to "2.5" cases send 10002. Clients tell these cases apart by
                        ' the message.
                        modJSON.SendJSON(CType(10000 + Val("2.1"), ResultCodes), "The parent folder of the folder you are trying to rename does not exist.", "", False, True)

                    ' The message repeats NewName as the client sent it, so the user sees which
                    ' name clashed.
                    Case modFMCore.moveFolderInfo.DestinationFolderExists
                        SharedMain.ModuleLog("RenameItem(): The folder '" & NZStr(Data.NewName, "") & "' already exists, please try a different name.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.2"), ResultCodes), "The folder '" & NZStr(Data.NewName, "") & "' already exists, please try a different name.", "", False, True)

                    Case modFMCore.moveFolderInfo.NoPermissionToDestinationParentFolder
                        SharedMain.ModuleLog("RenameItem(): You do not have enough permission to rename the folder.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.3"), ResultCodes), "You do not have enough permission to rename the folder.", "", False, True)

                    Case modFMCore.moveFolderInfo.NoPermissionToSourceFolder
                        SharedMain.ModuleLog("RenameItem(): You do not have enough permission to rename this folder.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.4"), ResultCodes), "You do not have enough permission to rename this folder.", "", False, True)

                    Case modFMCore.moveFolderInfo.SourceFolderDoesNotExist
                        SharedMain.ModuleLog("RenameItem(): The folder you are trying to rename does not exist.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.5"), ResultCodes), "The folder you are trying to rename does not exist.", "", False, True)

                    ' This is the only folder rename failure logged at ErrorNotify instead of
                    ' DebugInfo. Its text reports that the rename went through but the records did
                    ' not, and appends errMsg.
                    Case modFMCore.moveFolderInfo.ErrorWhenUpdatingDatabase
                        SharedMain.ModuleLog("RenameItem(): The folder was renamed, but its database records could not be updated: " & errMsg, modLogging.SeverityLvl.ErrorNotify, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.8"), ResultCodes), "The folder was renamed, but its database records could not be updated: " & errMsg, "", False, True)

                    ' Undefined and Case Else send the same wording and the same code, 10003, so
                    ' the client sees no difference between them.
                    Case modFMCore.moveFolderInfo.Undefined
                        SharedMain.ModuleLog("RenameItem(): Renaming failed, error returned was '" & errMsg & "'.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.6"), ResultCodes), "Renaming failed, error returned was '" & errMsg & "'.", "", False, True)

                    Case modFMCore.moveFolderInfo.InvalidCharacters
                        SharedMain.ModuleLog("RenameItem(): Folder contains invalid characters.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.7"), ResultCodes), "Folder contains invalid characters.", "", False, True)

                    ' Catches any moveFolderInfo value not listed above, so every failed folder
                    ' move still gets a reply.
                    Case Else
                        SharedMain.ModuleLog("RenameItem(): Renaming failed, error returned was '" & errMsg & "'.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.8"), ResultCodes), "Renaming failed, error returned was '" & errMsg & "'.", "", False, True)
                End Select
            End If
        Else
            ' File branch: same rename-in-place approach as the folder branch, but with
            ' moveFileInfo and fileMove2.
            Dim moveResult As New modFMCore.moveFileInfo
            moveResult = Nothing

            ' Checks the source path, built by IO.Path.Combine from DirectoryPath and OldName,
            ' before any move is tried. When the check fails, the RootID and combined path are
            ' logged at ErrorNotify and the method returns, so fileMove2 never runs.
            If Not modFMCore.fileExists(NZInt(Data.RootID, 0), IO.Path.Combine({NZStr(Data.DirectoryPath, ""), NZStr(Data.OldName, "")}), True) Then
                SharedMain.ModuleLog("RenameItem(): RootID: " & NZInt(Data.RootID, 0) & ", Path: " & IO.Path.Combine({NZStr(Data.DirectoryPath, ""), NZStr(Data.OldName, "")}), modLogging.SeverityLvl.ErrorNotify, False, False)
                ' Sends the literal 10002, which is the same number that the 2.1 to 2.5 cases
                ' below round to. A client therefore cannot tell this case from those by code
                ' alone.
                modJSON.SendJSON(10002, "The file you are trying to rename does not exists.", "", False, True)
                Exit Sub
            End If


            ' The arguments mirror the folder call: the same root and directory on both sides,
            ' only the name differs, and errMsg carries the failure text used below.
            If modFMCore.fileMove2(NZInt(Data.RootID, 0), NZStr(Data.DirectoryPath, ""), NZStr(Data.OldName, ""), NZInt(Data.RootID, 0), NZStr(Data.DirectoryPath, ""), NZStr(Data.NewName, ""), True,
                                   moveResult, errMsg) Then
                modJSON.SendJSON(ResultCodes.Success, "The file was renamed successfully.", "", False, True)

            Else
                ' moveFileInfo has no database case. The 2.1 to 2.5 values send 10002, while 2.6,
                ' 2.7 and Case Else send 10003.
                Select Case moveResult

                    Case modFMCore.moveFileInfo.DestinationDirDoesNotExist
                        SharedMain.ModuleLog("RenameItem(): The parent folder of the file you are trying to rename does not exist.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.1"), ResultCodes), "The parent folder of the file you are trying to rename does not exist.", "", False, True)

                    Case modFMCore.moveFileInfo.DestinationFileExists
                        SharedMain.ModuleLog("RenameItem(): The file '" & NZStr(Data.NewName, "") & "' already exists, please try a different name.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.2"), ResultCodes), "The file '" & NZStr(Data.NewName, "") & "' already exists, please try a different name.", "", False, True)

                    Case modFMCore.moveFileInfo.NoPermissionToDestinationDir
                        SharedMain.ModuleLog("RenameItem(): You do not have enough permission to rename the file.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.3"), ResultCodes), "You do not have enough permission to rename the file.", "", False, True)

                    Case modFMCore.moveFileInfo.NoPermissionToSourceFile
                        SharedMain.ModuleLog("RenameItem(): You do not have enough permission to access the file you are trying to rename.",
                                  modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.4"), ResultCodes), "You do not have enough permission to access the file you are trying to rename.", "", False, True)

                    Case modFMCore.moveFileInfo.SourceFileDoesNotExist
                        SharedMain.ModuleLog("RenameItem(): The file you are trying to rename does not exist.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.5"), ResultCodes), "The file you are trying to rename does not exist.", "", False, True)

                    ' Undefined and Case Else below share wording and code 10003, and both show
                    ' errMsg to the client.
                    Case modFMCore.moveFileInfo.Undefined
                        SharedMain.ModuleLog("RenameItem(): Renaming failed, error returned was '" & errMsg & "'.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.6"), ResultCodes), "Renaming failed, error returned was '" & errMsg & "'.", "", False, True)

                    Case modFMCore.moveFileInfo.InvalidCharacters
                        SharedMain.ModuleLog("RenameItem(): File contains invalid characters.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.7"), ResultCodes), "File contains invalid characters.", "", False, True)

                    ' Catches any other moveFileInfo value, so every failed file move gets a
                    ' reply.
                    Case Else
                        SharedMain.ModuleLog("RenameItem(): Renaming failed, error returned was '" & errMsg & "'.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.8"), ResultCodes), "Renaming failed, error returned was '" & errMsg & "'.", "", False, True)

                End Select
            End If
        End If
    End Sub
#End Region

#Region "Delete Directory/File"
    ''' <summary>
    ''' Deletes the item named by FileName inside DirectoryPath under RootID. Unlike the rename,
    ''' both folders and files read their name from FileName. The folder branch treats a missing
    ''' database record as success, and the file branch checks the file before deleting.
    ''' </summary>
    Private Sub DeleteItem(ByVal Data As Object)
        ' The same case-sensitive test as in RenameItem2: only "folder" exactly reaches
        ' folderDelete, and everything else goes through the file path.
        If NZStr(Data.ItmType, "").Equals("folder") Then
            Dim delResult As New modFMCore.deleteFolderInfo
            ' Starts from the type's default value, so a result the call does not set is read as
            ' that default in the checks below.
            delResult = Nothing

            ' The True argument, delResult and errMsg are passed to folderDelete. A True return
            ' sends success straight away.
            If modFMCore.folderDelete(NZInt(Data.RootID, 0), NZStr(Data.DirectoryPath, ""), NZStr(Data.FileName, ""), True, delResult, errMsg) Then
                SharedMain.ModuleLog("DeleteItem(): The folder was deleted successfully.", modLogging.SeverityLvl.DebugInfo, False, False)
                modJSON.SendJSON(ResultCodes.Success, "The folder was deleted successfully.", "", False, True)
            Else
                ' A folder missing from the database is answered as a success even though
                ' folderDelete returned False. The client gets the same log line and reply as for
                ' a normal delete.
                If delResult = modFMCore.deleteFolderInfo.FolderDoesNotExistInDatabase Then
                    SharedMain.ModuleLog("DeleteItem(): The folder was deleted successfully.", modLogging.SeverityLvl.DebugInfo, False, False)
                    modJSON.SendJSON(ResultCodes.Success, "The folder was deleted successfully.", "", False, True)
                Else
                    ' From the existing note: NotEnoughPermission and FolderIsNotEmpty both send
                    ' 10001, as do the two cases below them.
                    Select Case delResult
                        Case modFMCore.deleteFolderInfo.FolderIsNotEmpty
                            SharedMain.ModuleLog("DeleteItem(): Delete failed, the folder you are trying to delete is not empty. Please delete the folder contents before deleting the folder.",
                                modLogging.SeverityLvl.DebugInfo, False, False)
                            ' "1.1" to "1.4" round to 10001 and "1.5" to 10002, so the folder
                            ' delete failures differ mainly by the message.
                            modJSON.SendJSON(CType(10000 + Val("1.1"), ResultCodes), "Delete failed, the folder you are trying to delete is not empty. Please delete the folder contents before deleting the folder.", "", False, True)


                        Case modFMCore.deleteFolderInfo.NotEnoughPermission
                            SharedMain.ModuleLog("DeleteItem(): Delete failed, you do not have enough permission to delete this folder.", modLogging.SeverityLvl.DebugInfo, False, False)
                            modJSON.SendJSON(CType(10000 + Val("1.2"), ResultCodes), "Delete failed, you do not have enough permission to delete this folder.", "", False, True)

                        Case modFMCore.deleteFolderInfo.FolderDoesNotExistInDatabase
                        ' The client message is the full diagnostic text, with errMsg, RootID,
                        ' DirectoryPath and folder name, and it is identical to the log line.
                        ' 10001.3 rounds to 10001.
                        Case modFMCore.deleteFolderInfo.FolderDoesNotExistPhysically
                            SharedMain.ModuleLog("DeleteItem(): FolderDoesNotExistPhysically in deleteFolder.aspx.vb ->btnDelete_Click() : " & errMsg &
                                    ", RootID=" & NZInt(Data.RootID, 0) & ", DirectoryPath=" & NZStr(Data.DirectoryPath, "") & ", Folder=" &
                                    NZStr(Data.FileName, "") & ".", modLogging.SeverityLvl.DebugInfo, False, False)
                            modJSON.SendJSON(CType(10000 + Val("1.3"), ResultCodes), "FolderDoesNotExistPhysically in deleteFolder.aspx.vb ->btnDelete_Click() : " &
                                             errMsg & ", RootID=" & NZInt(Data.RootID, 0) & ", DirectoryPath=" & NZStr(Data.DirectoryPath, "") &
                                             ", Folder=" & NZStr(Data.FileName, "") & ".", "", False, True)


                        ' 10001.4 rounds down to 10001, so a database update failure shares its
                        ' code with the not-empty, permission and not-on-disk cases.
                        Case modFMCore.deleteFolderInfo.ErrorWhenUpdatingDatabase
                            SharedMain.ModuleLog("DeleteItem(): Delete failed, error returned was '" & errMsg & "'. Please try again.", modLogging.SeverityLvl.DebugInfo, False, False)
                            modJSON.SendJSON(CType(10000 + Val("1.4"), ResultCodes), "Delete failed, error returned was '" & errMsg & "'. Please try again.", "", False, True)

                        ' 10001.5 is a tie and rounds to the even 10002. That makes Undefined the
                        ' only folder delete failure sent as 10002.
                        Case modFMCore.deleteFolderInfo.Undefined
                            SharedMain.ModuleLog("DeleteItem(): Delete failed, error returned was '" & errMsg & "'. Please try again.", modLogging.SeverityLvl.DebugInfo, False, False)
                            modJSON.SendJSON(CType(10000 + Val("1.5"), ResultCodes), "Delete failed, error returned was '" & errMsg & "'. Please try again.", "", False, True)

                    End Select
                End If

            End If
        Else
            ' File branch: a pre-check, then fileDelete, then the deleteFileInfo result mapped to
            ' a reply.
            Dim delResult As New modFMCore.deleteFileInfo
            delResult = Nothing

            ' Uses the two-argument Path.Combine to build the path from DirectoryPath and
            ' FileName. The log line below records only DirectoryPath, so the file name is not in
            ' the log.
            If Not modFMCore.fileExists(NZInt(Data.RootID, 0), IO.Path.Combine(NZStr(Data.DirectoryPath, ""), NZStr(Data.FileName, "")), True) Then
                SharedMain.ModuleLog("DeleteItem(): The file you are trying to delete does not exists. Path: " & NZStr(Data.DirectoryPath, ""), modLogging.SeverityLvl.DebugInfo, False, False)
                ' This early exit sends the named ResultCodes member, not a computed 10000 plus
                ' Val code, so its number is whatever that enum member defines.
                modJSON.SendJSON(ResultCodes.FileDeleteFailed_FileDoesNotExists, "The file you are trying to delete does not exists.", "", False, True)
                Exit Sub
            End If


            ' Same call pattern as folderDelete. Success sends the file-specific success text.
            If modFMCore.fileDelete(NZInt(Data.RootID, 0), NZStr(Data.DirectoryPath, ""), NZStr(Data.FileName, ""), True, delResult, errMsg) Then
                SharedMain.ModuleLog("DeleteItem(): The file was deleted successfully.", modLogging.SeverityLvl.DebugInfo, False, False)
                modJSON.SendJSON(ResultCodes.Success, "The file was deleted successfully.", "", False, True)
            Else
                ' 10002.1 to 10002.4 round down and 10002.5 ties to the even 10002. Every file
                ' delete failure from fileDelete therefore sends 10002, and only the message tells
                ' them apart.
                Select Case delResult
                    Case modFMCore.deleteFileInfo.FileDoesNotExist
                        SharedMain.ModuleLog("DeleteItem(): The file you are trying to delete does not exists.", modLogging.SeverityLvl.DebugInfo, False, False)
                        ' FileDoesNotExist can still come back here if the file goes missing
                        ' between the pre-check and the delete call.
                        modJSON.SendJSON(CType(10000 + Val("2.1"), ResultCodes), "The file you are trying to delete does not exists.", "", False, True)

                    Case modFMCore.deleteFileInfo.NotEnoughPermission
                        SharedMain.ModuleLog("DeleteItem(): Delete failed, you do not have enough permission to delete this file.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.2"), ResultCodes), "Delete failed, you do not have enough permission to delete this file.", "", False, True)

                    ' DirectoryPath is wrapped in <b> tags, which go into both the log text and
                    ' the JSON message as written.
                    Case modFMCore.deleteFileInfo.ParentDirDoesNotExist
                        SharedMain.ModuleLog("DeleteItem(): Delete failed, the folder '<b>" & NZStr(Data.DirectoryPath, "") & "</b>' does not exist.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.3"), ResultCodes), "Delete failed, the folder '<b>" & NZStr(Data.DirectoryPath, "") & "</b>' does not exist.", "", False, True)

                    Case modFMCore.deleteFileInfo.Undefined
                        SharedMain.ModuleLog("DeleteItem(): Delete failed, error returned was '" & errMsg & "'. Please try again.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.4"), ResultCodes), "Delete failed, error returned was '" & errMsg & "'. Please try again.", "", False, True)

                    ' Catches any deleteFileInfo value not listed, and sends the same errMsg
                    ' wording as Undefined, so the client receives a reply for every failed file
                    ' delete.
                    Case Else
                        SharedMain.ModuleLog("DeleteItem(): Delete failed, error returned was '" & errMsg & "'. Please try again.", modLogging.SeverityLvl.DebugInfo, False, False)
                        modJSON.SendJSON(CType(10000 + Val("2.5"), ResultCodes), "Delete failed, error returned was '" & errMsg & "'. Please try again.", "", False, True)

                End Select
            End If


        End If
    End Sub

#End Region

End Class
