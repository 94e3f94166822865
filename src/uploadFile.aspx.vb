Imports System
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports Microsoft.VisualBasic
''' <summary>
''' Handles a file-manager upload page. On the first GET it reads RootID and path from the query
''' string, stores them in ViewState, and shows either the upload panel or a no-permission panel
''' based on directory permission flags "2" and "3". DoUpload saves a file whose target name is free
''' straight into the directory. If the name is taken, DoUpload parks the upload in a temp file and
''' offers replace (flag "2") or rename (flag "3"). The replace, rename and cancel postbacks work
''' only from paths that DoUpload keeps in ViewState, so DoUpload must run first. showLayer leaves
''' exactly one of seven panels visible after each step.
''' </summary>
Public Class uploadFile
    Inherits BaseFMPage

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Passed as the message argument to every getDirectoryPermissions2 call on this page.
    ''' </summary>
    Public errMsg As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

    Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        'Put user code to initialize the page here
        LitCss.Text = "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/ZenmeRia.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                      "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/iContact/iContact.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                      "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/PDate.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                      "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/Paging.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                      "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/css/tables.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                      "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/iFM/iFMMain.css"" type=""text/css"" rel=""stylesheet"">"

        ' Setup runs only on the first request; later postbacks rely on RootID and currDir already
        ' sitting in ViewState.
        If Not Page.IsPostBack Then
            ' Without RootID the page registers a script that alerts and closes the floater, then
            ' stops before any permission check or panel is chosen.
            If IsNothing(Request.QueryString("RootID")) Then
                ClientScript.RegisterStartupScript(GetType(String), "close", "<script type=""text/javascript"">alert('No RootID supplied.\n\nClosing...');closeUploadFloater(false);</" & _
                                                                     "script>")
                Exit Sub
            Else
                ViewState("RootID") = Request.QueryString("RootID")
            End If

            ' currDir is the directory relative to the root. It is prefixed with "Root" and
            ' suffixed with "\" for display.
            ViewState("currDir") = getWellFormedDirectoryPath(Request.QueryString("path"))
            lblCurrDir.Text = "Uploading File to <b>Root</b>" & ViewState("currDir") & "\"
            Dim permissions As New Hashtable
            ' Permission lookup failure and a lack of both flags "2" and "3" lead to the same
            ' no-permission panel.
            If getDirectoryPermissions2(ViewState("RootID"), ViewState("currDir"), permissions, getDirectoryPermissionInfo.Undefined, errMsg) Then
                If permissions("2") = "Y" Or permissions("3") = "Y" Then
                    ' upload, add, rename, move in
                    showLayer(dvUpload)
                Else
                    showLayer(dvNoPermission)
                End If
            Else
                showLayer(dvNoPermission)
            End If
            ' Wires the client-side toggle that shows or hides the new-name textbox.
            chkRename.Attributes("onclick") = "toggleRename()"
        End If
    End Sub

    Private Sub btnUpload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpload.Click
        DoUpload()
    End Sub
    ''' <summary>
    ''' Any runtime error below, such as a failed SaveAs, jumps to ErrHandler through On Error
    ''' rather than a Try block.
    ''' </summary>
    Private Sub DoUpload()
        On Error GoTo ErrHandler
        Dim absPath As String = ""
        Dim UploadedFilePath As String = String.Empty

        Dim upFileName As String = String.Empty
        Dim upExt As String = String.Empty

        Dim existingFile As FileInfo = Nothing
        Dim permissions As Hashtable = Nothing

        ' Only the first uploaded file is handled. An empty upload or a blank client name does
        ' nothing and leaves the current panel as it is.
        If RadUploadFM.UploadedFiles.Count > 0 AndAlso RadUploadFM.UploadedFiles(0).FileName <> "" Then
            ' get uploaded name
            upExt = IO.Path.GetExtension(RadUploadFM.UploadedFiles(0).FileName)

            ' A custom name is used only when the box is checked and the text is non-empty. The
            ' original extension is always appended, so "notes" with "a.txt" gives "notes.txt".
            If chkRename.Checked And txtNewNameOnUpload.Text <> "" Then
                upFileName = txtNewNameOnUpload.Text & upExt
                ' IsPlainFileName rejects separators and invalid characters, so the name cannot
                ' point outside the current directory.
                If Not IsPlainFileName(upFileName) Then
                    lblUploadError.Text = "The file name is not valid. Please choose another name."
                    Exit Sub
                End If
            Else
                ' GetFileName drops any client-side directory part that a browser may include in
                ' the posted name.
                upFileName = IO.Path.GetFileName(RadUploadFM.UploadedFiles(0).FileName)
            End If

            absPath = getWellFormedAbsFilePath(RootID, ViewState("currDir"), upFileName)
            ' The temp name starts with an 18-digit timestamp (yyyyMMddHHmmssffff) directly
            ' followed by the file name.
            UploadedFilePath = modFMCore.GetTempDir("", False) & "\" & Now.ToString("yyyyMMddHHmmssffff") & upFileName 'save with timestamp first to avoid filename conflicts

            ' Kept in ViewState so that the replace, rename and cancel handlers on later postbacks
            ' can find the temp file and its target.
            ViewState("UploadedFileExt") = upExt
            ViewState("UploadedFileName") = upFileName
            ViewState("AbsPath") = absPath
            ViewState("UploadedFilePath") = UploadedFilePath


            ' check file exists
            If File.Exists(absPath) Then
                ' file already exists
                existingFile = New FileInfo(absPath)
                ' Fills the side-by-side comparison of the existing file and the new upload shown
                ' on the replace and rename panels.
                lblExistingFile.Text = existingFile.Name
                imgExistingFile.ImageUrl = getFileIcon(existingFile.Extension, True)
                litExistingFile.Text = formatFileSize(existingFile.Length) & "<br />modified: " & formatFileModifiedDate(existingFile.LastWriteTime, True)

                imgNewFile.ImageUrl = getFileIcon(upExt, True)
                ' The new file's date is the server's current time, because the upload has no
                ' meaningful modified date.
                litNewFile.Text = formatFileSize(RadUploadFM.UploadedFiles(0).ContentLength) & "<br />uploaded: " & formatFileModifiedDate(Now(), True)
                ' save file into temp dir first

                RadUploadFM.UploadedFiles.Item(0).SaveAs(UploadedFilePath)

                ' check delete permissions
                permissions = New Hashtable
                If getDirectoryPermissions2(ViewState("RootID"), ViewState("currDir"), permissions, getDirectoryPermissionInfo.Undefined, errMsg) Then
                    ' Flag "2" permits overwriting, so the replace panel is offered. Flag "3"
                    ' permits only adding under a new name.
                    If permissions("2") = "Y" Then
                        ' replace
                        showLayer(dvReplace)
                    ElseIf permissions("3") = "Y" Then
                        ' add / rename
                        showLayer(dvRename)
                        ' Pre-fills the rename box with the upload's base name.
                        init_Rename()
                    Else
                        ' Without either flag, the temp copy is removed at once, since no later
                        ' step could use it.
                        File.Delete(UploadedFilePath)
                        showLayer(dvNoPermission)
                    End If
                Else
                    File.Delete(UploadedFilePath)
                    showLayer(dvNoPermission)
                End If

            Else
                ' file does not exists

                RadUploadFM.UploadedFiles.Item(0).SaveAs(absPath)
                ' With no name conflict, the upload is written directly to its final path and no
                ' temp file is involved.
                If LogUpload Then LogAction(ViewState("RootID"), ViewState("currDir"), upFileName, "U", "")

                lblOkFile.Text = ViewState("UploadedFileName")
                showLayer(dvOk)
            End If
        End If

        Exit Sub

ErrHandler:
        ' The description is HTML-encoded because it is placed into a label as markup.
        lblErrorMsg.Text = "An error has occurred while uploading the file: " & Server.HtmlEncode(Err.Description)
        ModuleLog("uploadFile » uploadFile » Error » " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorNotify, False, False)
        showLayer(dvError)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Declining to replace moves the user to the rename step, keeping the temp file.
    ''' </summary>
    Private Sub btnNoReplace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNoReplace.Click
        ' add /rename
        showLayer(dvRename)
        init_Rename()
    End Sub

    Private Sub btnReplace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReplace.Click
        Dim partFileName As String
        Dim partPath As String
        Dim slashPos As Integer

        ' Strips the first occurrence of the root directory to get a root-relative path. With root
        ' "D:\Files" and target "D:\Files\docs\a.txt", it gives "\docs\a.txt", so partPath is
        ' "\docs" and partFileName is "a.txt".
        Dim absPathROOT As String = Replace(ViewState("AbsPath"), modFMCore.GetRootDir(ViewState("RootID")), "", 1, 1)
        slashPos = absPathROOT.LastIndexOf("\")
        partFileName = absPathROOT.Substring(slashPos + 1)
        partPath = absPathROOT.Substring(0, slashPos)

        ' replace

        If File.Exists(ViewState("AbsPath")) Then
            ' Overwrites the target. An "XF" entry records that the old file was replaced,
            ' separately from the "U" upload entry below.
            File.Copy(ViewState("UploadedFilePath"), ViewState("AbsPath"), True)
            If LogDelete Then LogAction(ViewState("RootID"), partPath, partFileName, "XF", "Replaced by uploaded file with same name.")
        Else
            ' The target may have vanished since DoUpload checked it, so a plain copy is enough
            ' here.
            File.Copy(ViewState("UploadedFilePath"), ViewState("AbsPath"))
        End If
        ' The temp copy is removed once the target holds its contents.
        File.Delete(UploadedFilePath)
        If LogUpload Then LogAction(ViewState("RootID"), partPath, partFileName, "U", "Replaced existing file with same name.")

        lblOkFile.Text = ViewState("UploadedFileName")
        showLayer(dvOk)
    End Sub


    ''' <summary>
    ''' Returns to the upload panel and runs the client function that resets the form for the next
    ''' file.
    ''' </summary>
    Private Sub init_UploadAnotherFile()
        showLayer(dvUpload)
        ClientScript.RegisterStartupScript(GetType(String), "init_UploadAnotherFile", "<script type=""text/javascript"">init_UploadAnotherFile();</" & _
                                                                          "script>")
    End Sub
    Private Sub btnAnotherFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAnotherFile.Click
        init_UploadAnotherFile()
    End Sub
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click    'Cancel button
        ' does the same thing
        Response.Redirect("FM_viewFolder.aspx?RootID=" & RootID & "&path=" & Server.UrlEncode(ViewState("currDir")))
    End Sub
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click    ' Cancel button at the bottom
        ' does the same thing
        Response.Redirect("FM_viewFolder.aspx?RootID=" & RootID & "&path=" & Server.UrlEncode(ViewState("currDir")))
    End Sub
    Private Sub btnBack2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack2.Click    'Back button in Cancelled Div
        ' does the same thing
        Response.Redirect("FM_viewFolder.aspx?RootID=" & RootID & "&path=" & Server.UrlEncode(ViewState("currDir")))
    End Sub

    Private Sub btnAnotherFile2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAnotherFile2.Click
        init_UploadAnotherFile()
    End Sub

    ''' <summary>
    ''' Read from ViewState, so it only carries a value after the first GET has stored the
    ''' query-string RootID.
    ''' </summary>
    Protected ReadOnly Property RootID() As Integer
        Get
            Return NZInt(ViewState("RootID"), 0)
        End Get
    End Property

    ' cancel
    Private Sub btnCfmDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCfmDelete.Click, btnCfmDelete2.Click
        ' Discards the parked upload. The existence check makes a repeated cancel, or one made
        ' after the temp file is gone, harmless.
        If File.Exists(UploadedFilePath) Then File.Delete(UploadedFilePath)
        showLayer(dvCancelled)
    End Sub
    ''' <summary>
    ''' Hides all seven panels before showing the requested one, so exactly one panel is visible
    ''' afterwards.
    ''' </summary>
    Private Sub showLayer(ByRef dv As HtmlControls.HtmlGenericControl)
        dvNoPermission.Visible = False
        dvUpload.Visible = False
        dvReplace.Visible = False
        dvRename.Visible = False
        dvOk.Visible = False
        dvCancelled.Visible = False
        dvError.Visible = False
        dv.Visible = True
    End Sub


    Private Sub init_Rename()
        lblNewFile.Text = ViewState("UploadedFileName")
        ' Strips the extension from the stored name. For "report.pdf" with ".pdf", Left keeps 10 -
        ' 4 = 6 characters, giving "report".
        txtNewnameOnConflict.Text = Left(lblNewFile.Text, Len(lblNewFile.Text) - Len(UploadedFileExt))
        lblExt.Text = UploadedFileExt
    End Sub
    Private Sub btnRename_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRename.Click
        ' The temp file must still exist; it is gone after a replace, a cancel or a rename that
        ' already succeeded.
        If File.Exists(UploadedFilePath) Then
            If Not IsPlainFileName(txtNewnameOnConflict.Text & UploadedFileExt) Then
                lblRenameError.Text = "The file name is not valid. Please choose another name."
                Exit Sub
            End If
            ' The extension from the original upload is always appended, so the user edits only
            ' the base name.
            Dim absPath As String = getWellFormedAbsFilePath(RootID, ViewState("currDir"), txtNewnameOnConflict.Text & UploadedFileExt)
            ' On a name clash the rename panel stays in place with an error, so the user can retry
            ' with another name.
            If File.Exists(absPath) Then
                ' target file exists
                lblRenameError.Text = "The file '" & txtNewnameOnConflict.Text & "' already exists. Please choose another name."
            Else
                ' rename
                Try
                    ' Copy without overwrite throws if a file appears at the target after the
                    ' check; the Catch turns that into the error panel.
                    File.Copy(UploadedFilePath, absPath)
                    ' The temp file is deleted only after the copy succeeds, so a failed copy
                    ' leaves it available for another attempt.
                    File.Delete(UploadedFilePath)
                    If LogUpload Then LogAction(ViewState("RootID"), ViewState("currDir"), txtNewnameOnConflict.Text & UploadedFileExt, "U", "")
                Catch ex As Exception
                    lblErrorMsg.Text = "An error has occurred. The uploaded file may have been modified before we can rename it. Please contact you system administrator or try again later."
                    showLayer(dvError)
                    Exit Sub
                End Try

                lblOkFile.Text = txtNewnameOnConflict.Text & UploadedFileExt
                showLayer(dvOk)
            End If
        Else
            ' file does not exist any more
            lblErrorMsg.Text = "An error has occurred. The uploaded file may have been modified before we can rename it. Please contact you system administrator or try again later."
            showLayer(dvError)
        End If

    End Sub
    Private ReadOnly Property UploadedFilePath() As String
        Get
            Return NZStr(ViewState("UploadedFilePath"), "")
        End Get
    End Property
    Private ReadOnly Property UploadedFileName() As String
        Get
            Return NZStr(ViewState("UploadedFileName"), "")
        End Get
    End Property
    Private ReadOnly Property UploadedFileExt() As String
        Get
            Return NZStr(ViewState("UploadedFileExt"), "")
        End Get
    End Property
    Private Shared Function IsPlainFileName(ByVal name As String) As Boolean
        ' "." and ".." pass the invalid-character test but name directories, so they are rejected
        ' explicitly along with empty input.
        If String.IsNullOrEmpty(name) OrElse name = "." OrElse name = ".." Then Return False
        Return name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) < 0
    End Function
    Private Sub btnAnotherFile3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAnotherFile3.Click
        init_UploadAnotherFile()
    End Sub
End Class
