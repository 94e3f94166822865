Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.SessionState
Imports JsonFx.Json
Imports System.Data
Imports System.Data.SqlClient
Imports iFileManager.modJSON
Imports System.IO


Partial Public Class JSON
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    ''' <summary>
    ''' Handles a create-folder request. Data is late-bound and is read for RootID, DirID and
    ''' NewFoldername. The reply codes are 10002 for a bad name, 10005 when the folder already
    ''' exists, 10004 when creating it fails, 10003 when the database insert fails, Success
    ''' otherwise, and Err_GeneralError for any runtime error.
    ''' </summary>
    Private Sub CreateNewFolder2(ByVal Data As Object)
        ' Any runtime error jumps to ErrHandler, which logs it and sends Err_GeneralError.
        On Error GoTo ErrHandler

        ' Collects error text from the helper calls below, so that a failure can be written to the
        ' log together with its result code.
        Dim strErrMessage As String = String.Empty

        ' A missing or null RootID becomes 0, and that value is passed unchanged to every folder
        ' and database helper below.
        Dim intRootID As Integer = NZInt(Data.RootID, 0)
        ' Holds the parent folder's DirectoryPath, looked up by DirID. All later paths are built
        ' from this one value.
        Dim strRelative As String = String.Empty
        ' Given to folderExists as an out-style argument; nothing in this method reads it
        ' afterwards.
        Dim finfo As folderExistsInfo
        ' Built as strRelative & "\" & strNewFolderName. For example, "Docs\Reports" and "Q1" give
        ' "Docs\Reports\Q1". An empty strRelative gives "\Q1".
        Dim strFolderFullPath As String
        ' An absent name becomes the empty string. An empty string contains none of the forbidden
        ' characters, so it passes the check below.
        Dim strNewFolderName As String = NZStr(Data.NewFoldername, "")

        '  Generate the query
        Dim strSQL As String = "SELECT DirectoryPath FROM tblFMDirs WHERE DirID = " & modData.SQLQuotes(NZInt(Data.DirID, 0), modData.DBType.DBNumeric)

        'Set variable strRelative by passing SQL command for fetching DirectoryPath from tblFMDirs() against Dir ID
        strRelative = ModData.ExecSQLScalar(strSQL)

        'Check the presence of invalid characters in folder name
        If strNewFolderName.IndexOfAny("\/:*?""<>|") >= 0 Then
            ' Code 10002 is sent before any folder is created or any row is deleted. Only the
            ' DirectoryPath lookup has run by this point.
            SendJSON(10002, "A folder name cannot contain any of the following characters: \/:*?""<>|")
            ' Returning here skips both the disk work and the database work. A reply has already
            ' been sent, so nothing else may call SendJSON.
            Exit Sub
        End If

        'set the complete path of the new folder that will be created
        strFolderFullPath = strRelative & "\" & strNewFolderName

        ' The method only goes on to create the folder when folderExists reports the full path as
        ' absent; otherwise the client receives 10005.
        If Not folderExists(intRootID, strFolderFullPath, True, permissions.FMPermissions.Read, True, finfo, strErrMessage) Then

            ' createError and insertError receive detail from the helpers, but only strErrMessage
            ' is logged or reported.
            Dim createError As createFolderError
            ' Goes to insertFolderIntoDB2 when it is called further down.
            Dim insertError As insertFolderError

            ' Creates the folder on disk from the parent path and the new name. The database work
            ' follows only if this call succeeds. Any row already recorded for the same root and
            ' full path is deleted first, so that the insert below starts from a clean record.
            If createFolder2(intRootID, strRelative, strNewFolderName, True, createError, strErrMessage, True) Then
                'Generate SQL query for deleting a folder record from tblFMDirs table of given relative path
                Dim strSQLDelete As String = "DELETE FROM tblFMDirs WHERE RootID = " & intRootID & " AND DirectoryPath = " & _
                                             modData.SQLQuotes(strFolderFullPath, modData.DBType.DBStringN) & ";"

                ' Remove all traces of the folder from the database
                ModData.ExecSQLNonQuery(strSQLDelete)
                ' Now insert this new folder into the database
                System.Threading.Thread.Sleep(5000)
                ' After the pause, a row may already exist for this root and path. In that case no
                ' insert is made and the reply is still Success.
                If Not directoryExistsInDatabase2(intRootID, strFolderFullPath) Then
                    ' Inserts the folder record using the same root, parent path and name that
                    ' were used to create it on disk.
                    If Not insertFolderIntoDB2(intRootID, strRelative, strNewFolderName, Nothing, True, insertError, strErrMessage) Then
                        ' The folder already exists on disk at this point, so only the database
                        ' step has failed. The log line names insertFolderIntoDB so it can be told
                        ' apart from the disk failure logged further down.
                        ModuleLog("CreateNewFolder (insertFolderIntoDB) Err: " & strErrMessage, modLogging.SeverityLvl.DebugInfo)
                        ' Code 10003 means the disk step succeeded but the database record could
                        ' not be written.
                        SendJSON(10003, "Error creating folder record in database.")
                    Else
                        ' Uses the same Success message as the branch where the row already
                        ' existed, so the client cannot tell which path was taken.
                        SendJSON(ResultCodes.Success, "Folder " & strNewFolderName & " created successfully.")
                    End If
                Else
                    ' Sent when directoryExistsInDatabase2 already finds the path after the delete
                    ' and the pause.
                    SendJSON(ResultCodes.Success, "Folder " & strNewFolderName & " created successfully.")
                End If
            Else
                ' Neither the delete nor the insert has run, so the database is unchanged on this
                ' path.
                ModuleLog("CreateNewFolder (createFolder) Err: " & strErrMessage, modLogging.SeverityLvl.DebugInfo)
                ' Code 10004 covers any failure reported by createFolder2; the client gets no
                ' detail beyond the message.
                SendJSON(10004, "Error creating new folder.")
            End If
        Else
            ' A folder that already exists stops the request before any disk or database change is
            ' made.
            SendJSON(10005, "There is already a similar folder in this directory.")
        End If

        ' Without this exit, a request that succeeded would fall through into ErrHandler and send
        ' a second, error reply.
        Exit Sub
' Reached only through On Error GoTo, so every runtime error in the method, including failed SQL
' calls, ends here.
ErrHandler:
        ' Err.Number and Err.Description go to the log at ErrorNotify severity only; none of this
        ' detail is sent to the client.
        ModuleLog("JSON.ashx CreateNewFolder() Err: " & Err.Number & " " & Err.Description, modLogging.SeverityLvl.ErrorNotify)
        ' The client always receives the same generic text with Err_GeneralError, whichever step
        ' raised the error.
        SendJSON(ResultCodes.Err_GeneralError, "AJAX Error-Please retry. If this happens again, please inform support.")
    End Sub

    ''' <summary>
    ''' Moves a file or a folder between roots and directories while keeping its name, because
    ''' Data.FileName is passed as both the old name and the new name. This method has no On Error
    ''' handler, so a runtime error is not turned into a JSON reply here.
    ''' </summary>
    Private Sub MoveItem(ByVal Data As Object)
        ' Filled by folderMove or fileMove and appended to the messages for the database and
        ' undefined cases.
        Dim strErrMessage As String = String.Empty
        ' The folder branch calls folderMove and uses moveFolderInfo codes; the other branch calls
        ' fileMove and uses moveFileInfo codes.
        If NZStr(Data.ItemType, "") >= "folder" Then
            ' We're moving a folder
            Dim fresult As moveFolderInfo
            ' The Select Case below reads this value only after folderMove has returned False.
            fresult = New moveFolderInfo

            ' Missing root IDs default to 0 and missing directories or names default to the empty
            ' string before the call.
            If Not folderMove(NZInt(Data.OldRootID, 0), NZStr(Data.OldDir, ""), NZStr(Data.FileName, ""), NZInt(Data.NewRootID, 0), NZStr(Data.NewDir, ""), NZStr(Data.FileName, ""), True, fresult, strErrMessage) Then
                ' Each outcome maps to a code from 10001 to 10007. ErrorWhenUpdatingDatabase and
                ' Case Else both send 10007, so only the message text tells them apart.
                Select Case fresult
                    Case moveFolderInfo.DestinationParentFolderDoesNotExist
                        ModuleLog("MoveItem() Err: The destination folder does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10001, "The destination folder does not exist.")

                    Case moveFolderInfo.DestinationFolderExists
                        ModuleLog("MoveItem() Err: The destination folder contains a folder with the same name ('" & NZStr(Data.FileName, "") & "'), please try a different name.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10002, "The destination folder contains a folder with the same name ('" & NZStr(Data.FileName, "") & "'), please try a different name.")

                    Case moveFolderInfo.NoPermissionToDestinationParentFolder
                        ModuleLog("MoveItem() Err: You do not have enough permission to access the destination directory.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10003, "You do not have enough permission to access the destination directory.")

                    Case moveFolderInfo.NoPermissionToSourceFolder
                        ModuleLog("MoveItem() Err: You do not have enough permission to move this folder.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10004, "You do not have enough permission to move this folder.")

                    Case moveFolderInfo.SourceFolderDoesNotExist
                        ModuleLog("MoveItem() Err: The folder you are trying to move does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10005, "The folder you are trying to move does not exist.")

                    Case moveFolderInfo.ErrorWhenUpdatingDatabase
                        ' This case is logged at ErrorNotify severity, not DebugInfo, and the
                        ' helper's error text is passed back to the client.
                        ModuleLog("MoveItem() Err: The folder was moved, but its database records could not be updated: " & strErrMessage, modLogging.SeverityLvl.ErrorNotify)
                        SendJSON(10007, "The folder was moved, but its database records could not be updated: " & strErrMessage)

                    Case moveFolderInfo.Undefined
                        ModuleLog("MoveItem() Err: The destination folder does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10006, "Undefined error in renameFile.aspx.vb ->btnMove_Click(140) : " & strErrMessage)
                    Case Else
                        ModuleLog("MoveItem() Err: The destination folder does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10007, "Undefined error in renameFile.aspx.vb ->btnMove_Click(146) : " & strErrMessage)
                End Select
            Else
                ' Folder move successful
                SendJSON(ResultCodes.Success, "The folder was moved successfully.")
            End If
        Else
            ' We're moving a file
            Dim fresult As moveFileInfo
            ' As in the folder branch, this value is read only after fileMove returns False.
            fresult = New moveFileInfo

            ' Uses the same argument order as the folder call: old root, old directory, name, new
            ' root, new directory, name, then the flag, the result and the error text.
            If Not fileMove(NZInt(Data.OldRootID, 0), NZStr(Data.OldDir, ""), NZStr(Data.FileName, ""), NZInt(Data.NewRootID, 0), NZStr(Data.NewDir, ""), NZStr(Data.FileName, ""), True, fresult, strErrMessage) Then
                ' The file codes follow the same numbering as the folder codes, from 10001 to
                ' 10007, so a client can read a code the same way for either item type.
                Select Case fresult
                    Case moveFileInfo.DestinationDirDoesNotExist
                        ModuleLog("MoveItem() Err: The parent folder of the file you are trying to move does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10001, "The parent folder of the file you are trying to move does not exist.")

                    Case moveFileInfo.DestinationFileExists
                        ModuleLog("MoveItem() Err: A file with the same name ('" & NZStr(Data.FileName, "") & "') already exists in the destination directory, please try a different destination.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10002, "A file with the same name ('" & NZStr(Data.FileName, "") & "') already exists in the destination directory, please try a different destination.")

                    Case moveFileInfo.NoPermissionToDestinationDir
                        ModuleLog("MoveItem() Err: You do not have enough permission to move the file.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10003, "You do not have enough permission to move the file.")

                    Case moveFileInfo.NoPermissionToSourceFile
                        ModuleLog("MoveItem() Err: You do not have enough permission to access the file.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10004, "You do not have enough permission to access the file.")

                    Case moveFileInfo.SourceFileDoesNotExist
                        ModuleLog("MoveItem() Err: The file you are trying to move does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10005, "The file you are trying to move does not exist.")

                    Case moveFileInfo.Undefined
                        ModuleLog("MoveItem() Err: Undefined error in moveFile.aspx.vb ->btnMove_Click(118) : " & strErrMessage, modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10006, "Undefined error in moveFile.aspx.vb ->btnMove_Click(118) : " & strErrMessage)
                    Case Else
                        ModuleLog("MoveItem() Err: Undefined error in moveFile.aspx.vb ->btnMove_Click(124) : " & strErrMessage, modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10007, "Undefined error in moveFile.aspx.vb ->btnMove_Click(124) : " & strErrMessage)
                End Select
            Else
                ' Success is sent only when fileMove returns True; every failure path above sends
                ' a single non-success code.
                SendJSON(ResultCodes.Success, "The file was moved successfully.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same as MoveItem but calls folderMove2 and fileMove2. In the folder branch, OldDir
    ''' and NewDir are optional. Log lines keep the "MoveItem()" prefix, so a log search on that
    ''' prefix matches both methods.
    ''' </summary>
    Private Sub MoveItem2(ByVal Data As Object)
        Dim strErrMessage As String = String.Empty
        If NZStr(Data.ItemType, "") >= "folder" Then
            ' We're moving a folder
            Dim fresult As moveFolderInfo
            fresult = New moveFolderInfo
            ' Defaults to the empty string, which is passed on when the request has no OldDir
            ' member.
            Dim strOldDir As String = ""
            Dim strNewDir As String = ""
            ' HasProperty is checked before Data.OldDir is read, so a request without that member
            ' leaves strOldDir empty instead of reading it.
            If HasProperty(Data, "OldDir") Then
                strOldDir = NZStr(Data.OldDir, "")
            End If
            ' NewDir gets the same guard; an absent member leaves the destination directory as the
            ' empty string.
            If HasProperty(Data, "NewDir") Then
                strNewDir = NZStr(Data.NewDir, "")
            End If
            ' Receives the guarded directory values, but the root IDs and FileName are still read
            ' directly from Data.
            If Not folderMove2(NZInt(Data.OldRootID, 0), strOldDir, NZStr(Data.FileName, ""), NZInt(Data.NewRootID, 0), strNewDir, NZStr(Data.FileName, ""), True, fresult, strErrMessage) Then
                ' Maps folderMove2 outcomes to the same codes and messages that MoveItem uses, so
                ' a client can handle both methods alike.
                Select Case fresult
                    Case moveFolderInfo.DestinationParentFolderDoesNotExist
                        ModuleLog("MoveItem() Err: The destination folder does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10001, "The destination folder does not exist.")

                    Case moveFolderInfo.DestinationFolderExists
                        ModuleLog("MoveItem() Err: The destination folder contains a folder with the same name ('" & NZStr(Data.FileName, "") & "'), please try a different name.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10002, "The destination folder contains a folder with the same name ('" & NZStr(Data.FileName, "") & "'), please try a different name.")

                    Case moveFolderInfo.NoPermissionToDestinationParentFolder
                        ModuleLog("MoveItem() Err: You do not have enough permission to access the destination directory.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10003, "You do not have enough permission to access the destination directory.")

                    Case moveFolderInfo.NoPermissionToSourceFolder
                        ModuleLog("MoveItem() Err: You do not have enough permission to move this folder.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10004, "You do not have enough permission to move this folder.")

                    Case moveFolderInfo.SourceFolderDoesNotExist
                        ModuleLog("MoveItem() Err: The folder you are trying to move does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10005, "The folder you are trying to move does not exist.")

                    Case moveFolderInfo.ErrorWhenUpdatingDatabase
                        ModuleLog("MoveItem() Err: The folder was moved, but its database records could not be updated: " & strErrMessage, modLogging.SeverityLvl.ErrorNotify)
                        SendJSON(10007, "The folder was moved, but its database records could not be updated: " & strErrMessage)

                    Case moveFolderInfo.Undefined
                        ModuleLog("MoveItem() Err: The destination folder does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10006, "Undefined error in renameFile.aspx.vb ->btnMove_Click(140) : " & strErrMessage)
                    Case Else
                        ModuleLog("MoveItem() Err: The destination folder does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10007, "Undefined error in renameFile.aspx.vb ->btnMove_Click(146) : " & strErrMessage)
                End Select
            Else
                ' Folder move successful
                SendJSON(ResultCodes.Success, "The folder was moved successfully.")
            End If
        Else
            ' We're moving a file
            Dim fresult As moveFileInfo
            ' Unlike the folder branch, the file branch below reads OldDir and NewDir directly,
            ' just as MoveItem does.
            fresult = New moveFileInfo

            ' The name is passed twice to fileMove2, so the file keeps its name in the destination
            ' directory.
            If Not fileMove2(NZInt(Data.OldRootID, 0), NZStr(Data.OldDir, ""), NZStr(Data.FileName, ""), NZInt(Data.NewRootID, 0), NZStr(Data.NewDir, ""), NZStr(Data.FileName, ""), True, fresult, strErrMessage) Then
                ' The case-to-code mapping is identical to MoveItem's file branch; changing a code
                ' in one method leaves the other method unchanged.
                Select Case fresult
                    Case moveFileInfo.DestinationDirDoesNotExist
                        ModuleLog("MoveItem() Err: The parent folder of the file you are trying to move does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10001, "The parent folder of the file you are trying to move does not exist.")

                    Case moveFileInfo.DestinationFileExists
                        ModuleLog("MoveItem() Err: A file with the same name ('" & NZStr(Data.FileName, "") & "') already exists in the destination directory, please try a different destination.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10002, "A file with the same name ('" & NZStr(Data.FileName, "") & "') already exists in the destination directory, please try a different destination.")

                    Case moveFileInfo.NoPermissionToDestinationDir
                        ModuleLog("MoveItem() Err: You do not have enough permission to move the file.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10003, "You do not have enough permission to move the file.")

                    Case moveFileInfo.NoPermissionToSourceFile
                        ModuleLog("MoveItem() Err: You do not have enough permission to access the file.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10004, "You do not have enough permission to access the file.")

                    Case moveFileInfo.SourceFileDoesNotExist
                        ModuleLog("MoveItem() Err: The file you are trying to move does not exist.", modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10005, "The file you are trying to move does not exist.")

                    Case moveFileInfo.Undefined
                        ModuleLog("MoveItem() Err: Undefined error in moveFile.aspx.vb ->btnMove_Click(118) : " & strErrMessage, modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10006, "Undefined error in moveFile.aspx.vb ->btnMove_Click(118) : " & strErrMessage)
                    Case Else
                        ModuleLog("MoveItem() Err: Undefined error in moveFile.aspx.vb ->btnMove_Click(124) : " & strErrMessage, modLogging.SeverityLvl.DebugInfo)
                        SendJSON(10007, "Undefined error in moveFile.aspx.vb ->btnMove_Click(124) : " & strErrMessage)
                End Select
            Else
                ' Sent only when fileMove2 returns True.
                SendJSON(ResultCodes.Success, "The file was moved successfully.")
            End If
        End If
    End Sub
End Class
