''' <summary>
''' Code-behind for a file manager page that shows one folder of a root: it settles which root and
''' folder path to show, can create any missing folders along that path, reads the current user's
''' rights on the folder and then shows or hides the upload, new-folder, rename and settings
''' controls to match. Page_Load drives everything, calling viewFolder to build the breadcrumb and
''' start the client-side file listing, and the floater helpers to fill the upload and new-folder
''' URLs. The hidden fields hRoot and hDir carry the root ID and path across postbacks, while
''' cookies written by viewFolder let a later "initial" request reopen the last folder.
''' </summary>
Public Class FM_viewFolder
    Inherits BaseFMPage

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lblCurrDir As System.Web.UI.WebControls.Label
    Protected WithEvents listSortBy As System.Web.UI.WebControls.DropDownList
    Protected WithEvents tb_Upload As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tb_NewF As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents tb_Rename As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents btnRenameThis As IGWebAppSecure.RedirectLinkButton
    Protected WithEvents tb_Settings As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents btnSettings As IGWebAppSecure.RedirectLinkButton
    Protected WithEvents dvUploadFloat As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents dvCannotUpload As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents dvNewFFloat As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents dvCannotNewF As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents dvHelpFloat As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hRoot As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hDir As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hMode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hUploadUrl As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hNewFUrl As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents dgFiles As System.Web.UI.WebControls.DataGrid
    Protected lblNoFiles As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Public errMsg As String
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ViewAccess As Boolean = False
        Dim AddAccess As Boolean = False
        Dim WriteAccess As Boolean = False
        Dim PermsAccess As Boolean = False

        ' On a postback hRoot and hDir already hold the posted hidden-field values, so the root
        ' and path are chosen only on the first request.
        If Page.IsPostBack = False Then
            ' Restores the sort choice saved by viewFolder on an earlier visit.
            If Not IsNothing(Request.Cookies("SortMode")) Then Me.listSortBy.SelectedValue = Request.Cookies("SortMode").Value
            ' The last root and path come from cookies only when the query string has "initial"
            ' and both cookies exist; otherwise RootID and path come from the query string, with
            ' the default root when RootID is absent.
            If IsNothing(Request.QueryString("initial")) Or IsNothing(Request.Cookies("LastRootID")) Or IsNothing(Request.Cookies("LastPath")) Then
                'set the path for the first time
                If IsNothing(Request.QueryString("RootID")) Then
                    Me.hRoot.Value = CStr(getDefaultRootID())
                Else
                    Me.hRoot.Value = Request.QueryString("RootID")
                End If
                If IsNothing(Request.QueryString("path")) = False Then
                    Me.hDir.Value = Request.QueryString("path")
                End If
            Else
                'use we have in cookies
                Me.hRoot.Value = Request.Cookies("LastRootID").Value
                Me.hDir.Value = Request.Cookies("LastPath").Value
            End If
        End If

        'BuildPath
        Dim currRights As Hashtable = Nothing
        ' With BuildPath=1 each level of hDir is checked in turn and created if missing, so a deep
        ' path can be opened even when some of its parents do not exist yet.
        If CDbl(Request.QueryString("BuildPath")) = 1 Then
            Dim dirParts As String() = Nothing
            Dim paths As String = String.Empty
            Dim parentPath As String = String.Empty

            ' For example, hDir "\a\b" loses its leading backslash and splits into "a" and "b", so
            ' paths becomes "\a" and then "\a\b".
            dirParts = Split(Me.hDir.Value.TrimStart("\"), "\")
            For i As Integer = LBound(dirParts) To UBound(dirParts)
                paths &= "\" & dirParts(i)
                parentPath = paths
                If folderExists(Me.hRoot.Value, paths, True, FMPermissions.Read, False, folderExistsInfo.Undefined, "") = False Then
                    ' Removes the last segment and its backslash to get the parent: "\a\b" gives
                    ' "\a", and "\a" gives "", meaning the root.
                    parentPath = parentPath.Substring(0, parentPath.Length - dirParts(i).Length - 1)
                    CreateNFixFolder(Me.hRoot.Value, parentPath, dirParts(i), errMsg)
                    ' errMsg is a page field that CreateNFixFolder fills by reference; failures
                    ' are only logged and the loop goes on to the next level.
                    If Len(errMsg) > 0 Then ModuleLog("viewFolder>Page_Load()>errMsg:" & errMsg & "|hRoot.Value:" & hRoot.Value & "|ParentDir:" & parentPath & "|dirPath(i):" & dirParts(i), SeverityLvl.ErrorNotify, False, False)

                End If
            Next
            ' Stores the rebuilt path, which always starts with a backslash, back into hDir for
            ' the rest of the request.
            Me.hDir.Value = paths

        End If

        If folderExists(Me.hRoot.Value, Me.hDir.Value, True, FMPermissions.Read, False, folderExistsInfo.Undefined, "") Then
            Dim thisDirectoryPermissionInfo As getDirectoryPermissionInfo = getDirectoryPermissionInfo.Undefined

            ' Rights come back as a table keyed "1" to "4" with "Y" meaning granted; if the call
            ' fails, all four flags stay False and the page behaves as if no access was given.
            If getDirectoryPermissions2(Me.hRoot.Value, Me.hDir.Value, currRights, thisDirectoryPermissionInfo, errMsg) Then
                If currRights("4") = "Y" Then
                    ViewAccess = True
                End If
                If currRights("3") = "Y" Then
                    AddAccess = True
                End If
                If currRights("2") = "Y" Then
                    WriteAccess = True
                End If
                If currRights("1") = "Y" Then
                    PermsAccess = True
                End If
            End If

            If ViewAccess Then
                viewFolder(Me.hRoot.Value, Me.hDir.Value)
            Else 'No view access

                ' Without view access the grid is not built and the client script is told to load
                ' no files.
                ClientScript.RegisterStartupScript(Me.GetType(), _
                    "noPermission", "<script type=""text/javascript"">loadFiles(false);</script>")

            End If
        Else 'Folder does not exist

            ModuleLog("Trying to view a folder that does not exist, hRoot.Value=" & Me.hRoot.Value & ", hDir.Value=" & Me.hDir.Value & vbCrLf & GetCurrentUserIdentityDetails(), SeverityLvl.ErrorNotify, False, False)
            ' A missing folder gets logged with the user's identity, and the client-side
            ' folderMissing handler is run.
            ClientScript.RegisterStartupScript(Me.GetType(), _
                    "missing", "<script type=""text/javascript"">folderMissing();</script>")

        End If

        'Adjust the menu items
        If WriteAccess = True Or AddAccess = True Then

            ' Upload and new-folder are offered when the user has either write or add rights.
            dvCannotUpload.Visible = False

            generateUploadFloater(Me.hDir.Value, True)
            generateNewFFloater(Me.hDir.Value, True)
            Me.tb_NewF.Visible = True
            Me.tb_Upload.Visible = True

            ' An empty hDir is the root itself, which has no parent and so cannot be renamed.
            If Me.hDir.Value = "" Then
                'Root folder 
                tb_Rename.Visible = False
                btnRenameThis.Visible = False
            Else
                If WriteAccess = True Then
                    tb_Rename.Visible = True
                    btnRenameThis.Visible = True
                    ' The rename page gets the folder name and its parent path separately; for
                    ' "\a\b" that is Folder "b" and DirectoryPath "\a".
                    btnRenameThis.URL = "renameFolder.aspx?Mode=1&RootID=" & Me.hRoot.Value & "&Folder=" & encodeForUrl(getRightMostDirFromPath(Me.hDir.Value)) & "&DirectoryPath=" & encodeForUrl(getParentDirFromPath(Me.hDir.Value))
                Else
                    tb_Rename.Visible = False
                    btnRenameThis.Visible = False
                End If
            End If
        Else

            dvCannotUpload.Visible = True
            Me.generateUploadFloater(Me.hDir.Value, False)
            Me.generateNewFFloater(Me.hDir.Value, False)
            Me.tb_NewF.Visible = False
            Me.tb_Upload.Visible = False
            Me.tb_Rename.Visible = False

        End If

        ' Only the rights keyed "1" expose the settings link to the folder permissions page.
        If PermsAccess = True Then
            Me.tb_Settings.Visible = True
            Me.btnSettings.Visible = True
            Me.btnSettings.URL = "FM_editFolderPermissions.aspx?RootID=" & Me.hRoot.Value & "&DirectoryPath=" & encodeForUrl(Me.hDir.Value)
        Else
            Me.tb_Settings.Visible = False
            Me.btnSettings.Visible = False
        End If

    End Sub


    ''' <summary>
    ''' Puts the upload page URL for the current root and path into a hidden field, or shows the
    ''' cannot-upload notice when uploading is not allowed.
    ''' </summary>
    Private Sub generateUploadFloater(ByVal currDir As String, ByVal canUpload As Boolean)
        If canUpload Then
            Me.hUploadUrl.Value = "uploadFile.aspx?RootID=" & Me.hRoot.Value & "&path=" & encodeForUrl(currDir)
            dvCannotUpload.Visible = False
        Else
            dvCannotUpload.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Does the same as generateUploadFloater for the new-folder page, using the DirectoryPath
    ''' parameter name.
    ''' </summary>
    Private Sub generateNewFFloater(ByVal currDir As String, ByVal canCreate As Boolean)
        If canCreate Then
            Me.hNewFUrl.Value = "newFolder.aspx?RootID=" & Me.hRoot.Value & "&DirectoryPath=" & encodeForUrl(currDir)
            dvCannotNewF.Visible = False
        Else
            dvCannotNewF.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Called only after view access is confirmed. RootID arrives as an Integer converted from the
    ''' hidden field's string.
    ''' </summary>
    Private Sub viewFolder(ByVal RootID As Integer, ByVal currDir As String)

        ' Saves the sort choice in a cookie and the session so it carries over to later requests.
        Response.Cookies("SortMode").Value = Me.listSortBy.SelectedValue
        Session("SortMode") = Me.listSortBy.SelectedValue

        Dim currDirDrillDownMenu As String = String.Empty
        Dim currDirPath As String = String.Empty
        ' Builds one breadcrumb link per level: "\a\b" gives links to "\a" and "\a\b", shown as
        ' "a" and "b" with backslashes between them. Folder names are HTML-encoded for display and
        ' paths link-encoded for the script call.
        If Len(currDir) > 0 Then
            Dim dirArray() As String = Split(currDir.TrimStart("\"), "\")
            For i As Integer = 0 To dirArray.Length - 1
                currDirPath = currDirPath & "\" & dirArray(i)
                currDirDrillDownMenu = currDirDrillDownMenu & "\" & "<a href='javascript:gotoFolder(""" & encodeForLink(currDirPath) & """,true);loadFiles(true)'>" & Server.HtmlEncode(dirArray(i)) & "</a>"
            Next
        End If


        Me.lblCurrDir.Text = "Viewing Files in <b>" & GetRootCaption(RootID) & "</b>" & currDirDrillDownMenu

        Page.RegisterStartupScript("LoadFiles", "<script type=""text/javascript"">loadFiles(true);</script>")

        ' These cookies are what Page_Load reads back when a later request carries "initial".
        Response.Cookies("LastRootID").Value = RootID
        Response.Cookies("LastPath").Value = currDir


    End Sub

    ''' <summary>
    ''' Creates one folder under DirPath if it does not exist and makes sure it has a database
    ''' record. The function returns False only for an invalid name; other failures are logged and
    ''' reported through ErrMsg, which the caller checks by length.
    ''' </summary>
    Friend Function CreateNFixFolder(ByVal RootID As Integer, ByVal DirPath As String, ByVal NewFolderName As String, ByRef ErrMsg As String) As Boolean
        ' The string of forbidden characters is read as a set of characters, so any single one of
        ' them rejects the name.
        If NewFolderName.IndexOfAny("\/:*?""<>|") >= 0 Then
            ErrMsg = "A folder name cannot contain any of the following characters: \/:*?""<>|"
            Return False
        End If
        Dim newDirPath As String = DirPath & "\" & NewFolderName
        Dim existsInfo As folderExistsInfo = Nothing
        ' The check passes True where Page_Load passes False, and it may write into ErrMsg even
        ' when nothing is created.
        If Not folderExists(RootID, newDirPath, True, FMPermissions.Read, True, existsInfo, ErrMsg) Then
            Dim ErrMode As createFolderError = Nothing
            Dim ErrMode2 As insertFolderError = Nothing
            If createFolder(RootID, DirPath, NewFolderName, True, ErrMode, ErrMsg, True) = True Then
                'wipe the folder in the database
                Dim lSQLQuery As String = " DELETE FROM tblFMDirectoriesPermission " & _
                    " WHERE RootID=" & RootID & " AND DirectoryPath=" & SQLQuotes(newDirPath, DBType.DBStringN)
                ' Clears any permission rows left under the same root and path, so a newly created
                ' folder does not take on rights from an earlier folder of the same name.
                ExecSQLNonQuery(lSQLQuery, 240, False, "")
                ' The folder record is inserted only if it is not already in the database, so
                ' running this again for the same path does not add a duplicate.
                If directoryExistsInDatabase(RootID, newDirPath) = False Then
                    If insertFolderIntoDB(RootID, DirPath, NewFolderName, Nothing, True, ErrMode2, ErrMsg) = False Then
                        ModuleLog("CreateNFixFolder (insertFolderIntoDB) Err: " & ErrMsg, SeverityLvl.ErrorNotify, False, False)
                    End If
                End If
            Else
                ModuleLog("CreateNFixFolder (createFolder) Err: " & ErrMsg, SeverityLvl.ErrorNotify, False, False)
            End If
        End If

        Return True
    End Function

    Private Sub listSortBy_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listSortBy.SelectedIndexChanged

    End Sub
End Class
