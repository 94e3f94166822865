Imports System.IO
Imports System.Web

''' <summary>
''' Serves file upload and download requests picked by the Action parameter; the session-state
''' interface makes the session available to the helpers it calls.
''' </summary>
Public Class FileUpload : Implements System.Web.IHttpHandler, System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Passed as the error-message argument of getDirectoryPermissions2; IsReusable is False, so
    ''' each request gets its own instance and this field is not shared between requests.
    ''' </summary>
    Public errMsg As String
    ''' <summary>
    ''' Shape serialized by GetJSONStr; its three field names become the keys of the JSON reply.
    ''' </summary>
    Private Class JSONResult
        Public RetVal As Integer
        Public RetMsg As String
        Public RetData As String
    End Class

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim JSONRtn As String = String.Empty
        Dim DirPath As String = String.Empty
        Dim UserID As Integer = 0
        Dim DT As DataTable = Nothing
        ' An Action other than the four listed writes nothing to the response.
        Select Case context.Request.Params("Action")
            Case "FileUpload"
                FileUpload(context)

            Case "DownloadFile"
                SendFile(context, False)

            Case "OpenFile"
                SendFile(context, True)

            Case "DownloadShare"
                DownloadShare(context)

        End Select
    End Sub

    ''' <summary>
    ''' Saves the posted file into the folder given by DirID; when a file of that name exists, it
    ''' stages the upload in a temp directory and replies 10002 (replace) or 10003 (rename)
    ''' depending on permissions, otherwise it writes straight to the target; every failure replies
    ''' 10001.
    ''' </summary>
    Private Sub FileUpload(ByVal context As HttpContext)
        On Error GoTo FileUploadError
        HttpContext.Current.Response.ContentType = "text/plain"
        HttpContext.Current.Response.AppendHeader("charset", "UTF-8")

        Dim FullFilePath As String = String.Empty
        Dim DirPath As String = String.Empty
        Dim DirID As Integer = 0
        Dim TempOutputFilePath As String = String.Empty
        Dim Email As String = String.Empty
        Dim RootID As Integer = 0
        Dim DT As DataTable = Nothing
        Dim fi As IO.FileInfo = Nothing

        ' With no posted file, the reply is 10001 and nothing is touched.
        If context.Request.Files.Count <= 0 Then
            ModuleLog("FileUpload(): Error no file uploaded.", modLogging.SeverityLvl.ErrorLogOnly, False, False)
            HttpContext.Current.Response.Write(GetJSONStr(10001, "FileUpload(): Error no file uploaded.", ""))
            Exit Sub
        End If
        ' If the form lacks DirID, GetValues returns Nothing and the indexing error goes to the
        ' error label.
        DirID = modData.NZInt(context.Request.Form.GetValues("DirID")(0), 0)

        ' An unknown DirID leaves RootID 0 and DirPath empty, and the path and permission lookups
        ' below run with those values.
        If modData.ExecSQLDR("SELECT RootID, DirectoryPath FROM tblFMDirs WHERE DirID = " & DirID, DT, 240, False, "") > 0 Then
            RootID = NZInt(DT.Rows(0)("RootID"), 0)
            DirPath = NZStr(DT.Rows(0)("DirectoryPath"), "")
        End If

        Dim uploadFile As HttpPostedFile = context.Request.Files(0)
        ' Only the last path segment is kept, so a client path such as C:\Users\a\report.pdf
        ' becomes report.pdf.
        Dim FileName As String = Path.GetFileName(uploadFile.FileName.Replace("\", "/"))

        FullFilePath = getWellFormedAbsFilePath(RootID, DirPath, FileName)
        'check to see if file already exists system wide
        Dim TempSubDir As String = GetTempDir("", True)
        ' The temp name puts an 18-digit yyyyMMddHHmmssffff stamp before the original name, so
        ' repeated uploads of the same name rarely land on the same temp file.
        TempOutputFilePath = TempSubDir & "\" & Now.ToString("yyyyMMddHHmmssffff") & FileName

        Dim FilePremissions As New Hashtable
        ' The permissions come back in a Hashtable keyed by the strings "1" to "4" with "Y" for
        ' granted; an upload goes ahead only when "1", "2" or "3" is granted.
        If Not modFMCore.getDirectoryPermissions2(RootID, DirPath, FilePremissions, modFMCore.getDirectoryPermissionInfo.Undefined, errMsg) Then
            ModuleLog("FileUpload(): Error getting permissions.", modLogging.SeverityLvl.ErrorLogOnly, False, False)
            HttpContext.Current.Response.Write(GetJSONStr(10001, "FileUpload(): Error getting permissions.", ""))
            Exit Sub
        End If
        'If user does not have folder upload permission then exit
        If Not (FilePremissions("3") = "Y" OrElse FilePremissions("2") = "Y" OrElse FilePremissions("1") = "Y") Then
            ModuleLog("FileUpload(): No permissions to upload to this directory.", modLogging.SeverityLvl.ErrorLogOnly, False, False)
            HttpContext.Current.Response.Write(GetJSONStr(10001, "FileUpload(): No permissions to upload to this directory.", ""))
            Exit Sub
        End If

        ' For an existing file, "2" is checked before "3", so a user holding both gets the replace
        ' prompt.
        If File.Exists(FullFilePath) Then
            fi = New FileInfo(FullFilePath)
            If FilePremissions("2") = "Y" Then
                'Overwrite
                uploadFile.SaveAs(TempOutputFilePath)
                ModuleLog("FileUpload() Replace: This folder already contains a file named " & FileName, modLogging.SeverityLvl.DebugInfo, False, False)

                ' The file is kept in the temp path and RetData joins the target path, RootID and
                ' temp path with Chr(149) for the replace step to use.
                HttpContext.Current.Response.Write(GetJSONStr(10002, "This folder already contains a file named " & FileName & ". Would you like to replace the existing file?", FullFilePath & Chr(149) & RootID & Chr(149) & TempOutputFilePath))
            ElseIf FilePremissions("3") = "Y" Then
                'Rename
                uploadFile.SaveAs(TempOutputFilePath)
                ModuleLog("FileUpload() Rename: This folder already contains a file named " & FileName, modLogging.SeverityLvl.DebugInfo, False, False)
                ' The rename branch also stages the upload in the temp path but returns empty
                ' RetData.
                HttpContext.Current.Response.Write(GetJSONStr(10003, "This folder already contains a file named " & FileName & ". please choose a new name for your uploaded file.", ""))
            Else
                ' With only "1" granted, nothing is saved and the reply reports the clash.
                HttpContext.Current.Response.Write(GetJSONStr(10001, "This folder already contains a file named " & FileName & ".", ""))
            End If
        Else
            ' With no name clash the upload goes straight to its final path, and it is logged only
            ' when LogUpload is set.
            uploadFile.SaveAs(FullFilePath)
            If SharedMain.LogUpload Then modFMCore.LogAction(RootID, DirPath, FileName, "U", "")
            HttpContext.Current.Response.Write(GetJSONStr(modJSON.ResultCodes.Success, "File uploaded successfully.", ""))
        End If
        ' Exit Sub keeps the success path from running into the error handler below.
        Exit Sub

' Any runtime error above is logged with ErrorNotify and its description returned in a 10001
' reply.
FileUploadError:
        SharedMain.ModuleLog("modFMCore FileUpload() Err: " & Err.Number & " " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
        HttpContext.Current.Response.Write(GetJSONStr(10001, "FileUpload() Err: " & Err.Description, ""))
    End Sub


    ''' <summary>
    ''' Sends one file, located by RID (root), FID (folder relative to the root) and FN (file name),
    ''' inline or as an attachment, after the containment, permission and existence checks pass.
    ''' </summary>
    Private Sub SendFile(ByVal context As HttpContext, ByVal IsInline As Boolean)
        Dim RootID As Integer = modData.NZInt(context.Request.Params("RID"), 0)

        Dim FID = modData.NZStr(context.Request.Params("FID"), "")
        Dim FN = modData.NZStr(context.Request.Params("FN"), "")

        Dim fi As IO.FileInfo

        'trim the backslashes off of both ends of the FID
        If Not String.IsNullOrEmpty(FID) Then
            ' Backslashes are trimmed because Path.Combine drops sRoot when a later part starts
            ' with one; "\Docs\" would otherwise resolve from the drive root instead of the root
            ' directory, e.g. "\Docs\Sub\\" becomes "Docs\Sub".
            While Right(FID, 1) = "\"
                FID = Mid(FID, 1, Len(FID) - 1)
            End While
            ' Only a single leading backslash is removed, while the loop above strips every
            ' trailing one.
            If Left(FID, 1) = "\" Then
                FID = Mid(FID, 2)
            End If
        End If


        Dim sRoot As String
        sRoot = modFMCore.GetRootDir(RootID)

        ' When the raw values do not name an existing file, both are URL-decoded, e.g.
        ' "My%20File.pdf" becomes "My File.pdf", and the decoded forms are used from here on.
        If Not File.Exists(Path.Combine(sRoot, FID, FN)) Then
            FID = HttpUtility.UrlDecode(FID)
            FN = HttpUtility.UrlDecode(FN)
        End If

        ' IsFileInFolder checks only where the path resolves, not whether the file exists; the
        ' existence check follows after the permission lookup.
        If Not IsFileInFolder(sRoot, FID, FN) Then
            ModuleLog("DownloadFile(): File does not exist. Path: " & FID & "\" & FN, modLogging.SeverityLvl.DebugInfo, False, False)
            modJSON.SendJSON(modJSON.ResultCodes.Err_GeneralError, "File does not exist.", "", False, True)
            Exit Sub
        End If

        'UserPermissions for this file.
        Dim FilePremissions As New Hashtable
        ' Permissions are looked up with FID without a leading backslash; downloading needs "4",
        ' "2" or "1" to be "Y".
        If Not modFMCore.getDirectoryPermissions2(RootID, FID, FilePremissions, modFMCore.getDirectoryPermissionInfo.Undefined, errMsg) Then
            ModuleLog("DownloadFile(): Error getting permissions.", modLogging.SeverityLvl.ErrorLogOnly, False, False)
            modJSON.SendJSON(modJSON.ResultCodes.Err_GeneralError, "Error checking permissions to file.", "", False, True)
            Exit Sub
        End If

        'if user does not have download permission then error.
        If Not (FilePremissions("4") = "Y" OrElse FilePremissions("2") = "Y" OrElse FilePremissions("1") = "Y") Then
            ModuleLog("DownloadFile(): No permissions to access this file.", modLogging.SeverityLvl.ErrorLogOnly, False, False)
            modJSON.SendJSON(modJSON.ResultCodes.Err_GeneralError, "No permissions to access this file.", "", False, True)
            Exit Sub
        End If

        ' The earlier File.Exists only picked raw or decoded names, so this check is what stops a
        ' missing file.
        If Not File.Exists(Path.Combine(sRoot, FID, FN)) Then
            ModuleLog("DownloadFile(): File does not exist. Path: " & Path.Combine(CStr(modFMCore.GetRootID(CStr(RootID))), FID, FN), modLogging.SeverityLvl.DebugInfo, False, False)
            modJSON.SendJSON(modJSON.ResultCodes.Err_GeneralError, "File does not exist.", "", False, True)
            Exit Sub
        End If

        ' IsInline decides only the Content-Disposition type; both branches send the name in the
        ' filename* form with UTF-8 percent-encoding.
        If IsInline Then
            ' The logged path gets a leading backslash, or is empty at the root, matching the form
            ' the other LogAction calls in this handler use.
            If SharedMain.LogDownload Then modFMCore.LogAction(RootID, If(FID = "", "", "\" & FID), FN, "D", "Inline")
            HttpContext.Current.Response.ContentType = GetMimeType(FN)
            HttpContext.Current.Response.AddHeader("Content-Disposition", "inline; filename*=UTF-8''" + HttpUtility.UrlEncode(FN, System.Text.Encoding.UTF8)) 'Actually makes it show up...
        Else
            If SharedMain.LogDownload Then modFMCore.LogAction(RootID, If(FID = "", "", "\" & FID), FN, "D", "")
            HttpContext.Current.Response.ContentType = GetMimeType(FN)
            HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename*=UTF-8''" + HttpUtility.UrlEncode(FN, System.Text.Encoding.UTF8)) 'Actually makes it show up...
        End If

        ' The FileInfo only supplies the absolute FullName that RangeDownload opens.
        fi = New IO.FileInfo(Path.Combine(modFMCore.GetRootDir(RootID), FID, FN))
        RangeDownload(fi.FullName, context)
    End Sub


    ''' <summary>
    ''' Serves a shared file by the GUID in ID, counting the download and redirecting to
    ''' filenotfound.htm when the share is unknown or past its ValidToDate.
    ''' </summary>
    Private Sub DownloadShare(ByVal context As HttpContext)

        Dim GUID As String = modData.NZStr(HttpUtility.UrlDecode(context.Request.Params("ID")), "")
        Dim DirPath As String
        Dim FileName As String
        Dim RootID As Integer
        Dim Sql As String = String.Empty
        Dim DT As DataTable = Nothing
        Dim DR As DataRow
        Dim fi As IO.FileInfo

        ' The batch bumps NoOfDownloads and selects the row only if the update touched one, so an
        ' expired or unknown GUID returns no rows and no count; each call counts, including each
        ' range request of one download.
        Sql = "UPDATE tblFMTempFileSharing SET NoOfDownloads=ISNULL(NoOfDownloads,0)+1" & _
              " WHERE GUID=" & modData.SQLQuotes(GUID, modData.DBType.DBStringN) & _
              " AND ValidToDate >= GETDATE(); IF @@ROWCOUNT>0 BEGIN SELECT DirectoryPath,FileName,RootID FROM tblFMTempFileSharing" & _
              " WHERE GUID=" & modData.SQLQuotes(GUID, modData.DBType.DBStringN) & _
              " AND ValidToDate >= GETDATE(); END"
        modData.ExecSQLDR(Sql, DT, 240, False, "")
        DirPath = String.Empty
        FileName = String.Empty
        RootID = 0
        If DT.Rows.Count > 0 Then
            DR = DT.Rows(0)
            DirPath = modData.NZStr(DR("DirectoryPath"), "")
            FileName = modData.NZStr(DR("FileName"), "")
            RootID = modData.NZInt(DR("RootID"), 0)

            ' The stored path's first character, its leading backslash, is dropped for the
            ' Path.Combine reason noted in SendFile, e.g. "\Docs\A" becomes "Docs\A".
            If Not String.IsNullOrEmpty(DirPath) Then
                DirPath = Right(DirPath, DirPath.Length - 1)
            End If

            ' A share row whose file is gone gets a JSON error rather than the redirect.
            If Not File.Exists(Path.Combine(GetRootDir(RootID), DirPath, FileName)) Then
                ModuleLog("DownloadFile(): File does not exists.", modLogging.SeverityLvl.DebugInfo, False, False)
                modJSON.SendJSON(modJSON.ResultCodes.Err_GeneralError, "File does not exists.", "", False, True)
                Exit Sub
            Else
                If SharedMain.LogDownload Then modFMCore.LogAction(RootID, If(DirPath = "", "", "\" & DirPath), FileName, "D", "")
                HttpContext.Current.Response.ContentType = GetMimeType(FileName)
                HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename*=UTF-8''" + HttpUtility.UrlEncode(FileName, System.Text.Encoding.UTF8)) 'Actually makes it show up...
                fi = New IO.FileInfo(Path.Combine(GetRootDir(RootID), DirPath, FileName))
                RangeDownload(fi.FullName, context)
            End If
        Else
            ' Only a missing or expired share reaches the static not-found page.
            HttpContext.Current.Response.Redirect("filenotfound.htm")
        End If
    End Sub

    ''' <summary>
    ''' Resolves dir to an absolute path without trailing separators, so "C:\Root\" and "C:\Root"
    ''' compare equal; an empty dir means the current directory.
    ''' </summary>
    Private Function GetFullDirPath(ByVal dir As String) As String
        Return Path.GetFullPath(If(String.IsNullOrEmpty(dir), ".", dir)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Returns True only when root plus subDir resolves to root or below it and fileName resolves
    ''' directly inside that folder; any exception, such as one from illegal path characters, gives
    ''' False.
    ''' </summary>
    Private Function IsFileInFolder(ByVal root As String, ByVal subDir As String, ByVal fileName As String) As Boolean
        Try
            Dim rootPath As String = GetFullDirPath(root)
            Dim dirPath As String = GetFullDirPath(Path.Combine(root, subDir))
            Dim filePath As String = Path.GetFullPath(Path.Combine(root, subDir, fileName))
            ' Appending the separator keeps "C:\Root2" from passing as inside "C:\Root"; a subDir
            ' of "..\X" resolves beside the root and fails here.
            If Not (dirPath.Equals(rootPath, StringComparison.OrdinalIgnoreCase) OrElse dirPath.StartsWith(rootPath & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) Then
                Return False
            End If
            Dim fileDir As String = Path.GetDirectoryName(filePath)
            ' GetDirectoryName yields nothing for a drive root, which is rejected.
            If String.IsNullOrEmpty(fileDir) Then Return False
            ' A fileName such as "..\a.txt" resolves into the parent of dirPath and fails this
            ' comparison.
            Return GetFullDirPath(fileDir).Equals(dirPath, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the extension, upper-cased so the match ignores case, to a content type; any other
    ''' extension, or none, gives application/octet-stream.
    ''' </summary>
    Private Function GetMimeType(ByVal Filename As String) As String
        Dim ext As String = UCase(System.IO.Path.GetExtension(Filename))
        Select Case ext
            Case ".DOC"
                Return "application/msword"
            Case ".DOCX"
                Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
            Case ".XLS"
                Return "application/vnd.ms-excel"
            Case ".XLSX"
                Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
            Case ".PPT"
                Return "application/vnd.ms-powerpoint"
            Case ".PPTX"
                Return "application/vnd.openxmlformats-officedocument.presentationml.presentation"
            Case ".PDF"
                Return "application/pdf"
            Case ".GIF"
                Return "image/gif"
            Case ".JPG", ".JPEG"
                Return "image/jpeg"
            Case ".PNG"
                Return "image/png"
            Case ".ZIP"
                Return "application/x-zip-compressed"
            Case ".MP4"
                Return "video/mp4"
            Case ".MP3"
                Return "audio/mpeg"
            Case ".MPG", ".MPEG"
                Return "video/mpeg"
            Case ".FLV"
                Return "video/x-flv"
            Case Else
                Return "application/octet-stream"
        End Select
    End Function

    ''' <summary>
    ''' Streams fullpath honouring a single-range Range header of the forms "bytes=a-b", "bytes=a-"
    ''' or "bytes=-n"; multiple or unsatisfiable ranges throw an HTTP 416, and without a header the
    ''' whole file is sent.
    ''' </summary>
    Private Sub RangeDownload(ByVal fullpath As String, ByVal context As HttpContext)
        Dim requestedEnd, startBytes, fileSize, responseLength As Long
        Dim endByte As Long
        Dim readPosition As Long = 0
        Dim requestedStart As Long
        ' read in the file we are working on from the file system  
        ' let the browser know we accept byte-range requests  


        Using reader As New StreamReader(fullpath)
            ' get file length  
            fileSize = reader.BaseStream.Length
            ' initialize start byte at first byte  
            startBytes = 0
            ' by default, the end byte is the last byte of the file  
            endByte = fileSize - 1
            ' specify the entire length of the file as default response length  
            responseLength = fileSize

            ' Advertises byte ranges on every response so clients may resume or seek.
            context.Response.AddHeader("Accept-Ranges", "bytes")
            ' check if elements exist in header  
            'Content-Range: bytes 0-0/11667187
            If Not String.IsNullOrEmpty(context.Request.ServerVariables("HTTP_RANGE")) Then
                ' set start and end based on range data passed from the HTTP header  
                requestedStart = startBytes
                requestedEnd = endByte
                ' split the range header to retrieve exact start and endbyte value  
                ' header range data should be in such a form:  
                ' [0] -> bytes  
                ' [1] -> 0-*  
                Dim range As String()
                ' The header is split on "=", and range(1) holds the spec after "bytes".
                range = context.Request.ServerVariables("HTTP_RANGE").Split(Convert.ToChar("="))
                Dim rangeValue = range(1)
                ' check if the range value contains more than one range  
                If rangeValue.IndexOf(",") > -1 Then
                    ' if request is for more than one range value, send error code  
                    context.Response.AddHeader("Content-Range", "bytes " & startBytes & "-" & endByte & "/" & fileSize)
                    ' Any comma means several ranges, which are refused with 416 after the
                    ' full-file Content-Range is set.
                    Throw New HttpException(416, "Requested Range Not Satisfiable")
                End If
                ' check if the value is in the ending form of -n  
                ' if so, then retrieve the final n bytes of the file  
                If rangeValue.StartsWith("-") Then
                    ' A suffix "-n" takes the last n bytes; with a 1000-byte file, "-100" gives
                    ' start 900, and Math.Max turns an n over 1000 into the whole file.
                    requestedStart = Math.Max(0, fileSize - Convert.ToInt64(rangeValue.Substring(1)))
                Else
                    ' otherwise split the final range value based on the range divider (-)  
                    range = rangeValue.Split(Convert.ToChar("-"))
                    ' set start file value  
                    requestedStart = Convert.ToInt64(range(0))
                    ' if given, set the end file value  
                    Dim parse As Long = 0
                    ' An open range such as "200-" leaves range(1) empty, so requestedEnd becomes
                    ' fileSize and is clamped just after to the last byte, e.g. 200 to 999 of
                    ' 1000.
                    If range.Length > 1 AndAlso Long.TryParse(range(1), parse) Then
                        requestedEnd = Convert.ToInt64(range(1))
                    Else
                        requestedEnd = fileSize
                    End If
                End If
                ' make sure the end value is within the file bounds  
                requestedEnd = If(requestedEnd > endByte, endByte, requestedEnd)
                ' check the start byte and end byte for proper sequence and lengths  
                If requestedStart > requestedEnd OrElse requestedStart > fileSize - 1 OrElse requestedEnd >= fileSize Then
                    ' A reversed range like "500-400" or a start past the last byte throws 416
                    ' with the full-file Content-Range.
                    context.Response.AddHeader("Content-Range", "bytes " & startBytes & "-" & endByte & "/" & fileSize)
                    Throw New HttpException(416, "Requested Range Not Satisfiable")
                End If
                ' set start and end data values  
                startBytes = requestedStart
                endByte = requestedEnd

                ' Both ends are inclusive, so 900 to 999 gives 100 bytes.
                responseLength = endByte - startBytes + 1
                ' set position of file reader based on start byte position specified  
                readPosition = reader.BaseStream.Seek(startBytes, SeekOrigin.Begin)
                ' set the response code to 206, partial content response being returned from server  
                context.Response.StatusCode = 206
            End If
        End Using

        ' Content-Range is sent on full responses too, e.g. "bytes 0-999/1000"; readPosition came
        ' from the reader's Seek and is the only value kept after the reader closed.
        context.Response.AddHeader("Content-Range", "bytes " & startBytes & "-" & endByte & "/" & fileSize)
        context.Response.AddHeader("Content-Length", responseLength.ToString())
        ' write the requested range of the file to the browser  
        context.Response.WriteFile(fullpath, readPosition, responseLength)
        ' Ends the response so nothing is written after the file bytes.
        context.Response.End()
    End Sub

    ''' <summary>
    ''' Serializes a JSONResult and wraps it under a "d" key, so the client reads RetVal, RetMsg and
    ''' RetData from the d property of the reply.
    ''' </summary>
    Private Function GetJSONStr(ByVal RetVal As Integer, ByVal RetMsg As String, ByVal RetData As String) As String
        Dim x As JSONResult
        Dim json As New JsonFx.Json.JsonWriter
        x = New JSONResult
        x.RetVal = RetVal
        x.RetMsg = RetMsg
        x.RetData = RetData
        Return "{""d"":" & json.Write(x) & "}"
    End Function

    ''' <summary>
    ''' False tells ASP.NET not to reuse one instance across requests.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class
