Option Explicit On

''' <summary>
''' Builds the folder listing: subfolders come from the permission tables, files come from disk
''' under the root, and both go into one table bound to dgFiles with folders first.
''' </summary>
Public Class viewFolder_ajax
    Inherits iFileManager.BaseFMPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Public RootID As String
    Public DirectoryPath As String

    ''' <summary>
    ''' Each Response.Redirect ends the response by default, so later code does not run. Only the
    ''' presence of the nopermission or missing query key matters, not its value.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsNothing(Request.QueryString("nopermission")) Then
            Response.Redirect("viewFolderNoPermission.htm")
        End If
        If Not IsNothing(Request.QueryString("missing")) Then
            Response.Redirect("viewFolderMissing.htm")
        End If

        '--
        '-- Validate Parameters
        '--  -- DirectoryPath can be empty
        '--
        If IsNothing(Request.Form("RootID")) Then
            ' A missing RootID form field sends the caller to the error page. A missing Path
            ' becomes "", the root folder.
            Response.Redirect("viewFolderError.htm")
        Else
            RootID = Request.Form("RootID")
        End If

        If IsNothing(Request.Form("Path")) Then
            DirectoryPath = ""
        Else
            DirectoryPath = Request.Form("Path")
        End If

        '--
        '-- Check Permissions
        '--
        Dim existsInfo As New folderExistsInfo
        ' folderExists checks the folder with Read permission required; when it fails the caller
        ' sees the missing-folder page. RootID goes to viewFolder's Integer parameter, so a
        ' non-numeric value raises a conversion error there.
        If Not folderExists(RootID, DirectoryPath, True, FMPermissions.Read, False, existsInfo, "") Then
            Response.Redirect("viewFolderMissing.htm")
        Else
            viewFolder(RootID, DirectoryPath)
        End If
    End Sub

    ''' <summary>
    ''' Fills one table with subfolders first and then files. Each row carries optional action
    ''' links, left empty when the matching permission is lacking.
    ''' </summary>
    Private Sub viewFolder(ByVal RootID As Integer, ByVal currDir As String)
        Dim dt As New DataTable
        Dim da As DataColumn
        da = New DataColumn("Type", GetType(System.String))
        dt.Columns.Add(da)

        da = New DataColumn("Name", GetType(System.String))
        dt.Columns.Add(da)

        da = New DataColumn("Link", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("Size", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("Desc", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("Icon", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("Modified", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("RelPath", GetType(System.String))
        dt.Columns.Add(da)

        'links
        da = New DataColumn("RLink", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("DLink", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("SLink", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("LLink", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("MLink", GetType(System.String))
        dt.Columns.Add(da)
        da = Nothing

        '--
        '-- VIEW Directories
        '--
        Dim regDir As New ArrayList
        ' RecipientString is spliced into the query as a SQL condition. Each Replace below
        ' rewrites Target to one table alias, so the same condition is tested against the view,
        ' edit, add and security rows.
        Dim Recipient As String = HttpContext.Current.Session("RecipientString")
        ' Name is the text after the last backslash: for "\A\B", REVERSE gives "B\A\", CHARINDEX
        ' finds 2 and RIGHT takes 1 character, "B". Parent is '' when the only backslash is the
        ' first character, as in "\A", where LEN and CHARINDEX are both 2. The inner joins list a
        ' folder only if it has rows for permissions 4, 2, 3 and 1 in this root. The folder must
        ' also be a direct child of currDir, with the trailing backslashes trimmed.
        Dim strPerm As String = "SELECT DISTINCT RIGHT(viewp.DirectoryPath,CHARINDEX('\',REVERSE(viewp.DirectoryPath))-1) AS Name, " & _
                                      "viewp.DirectoryPath, " & _
                                      "CASE WHEN LEN(viewp.DirectoryPath) = CHARINDEX('\',REVERSE(viewp.DirectoryPath)) THEN '' " & _
                                           "ELSE viewp.ParentDir END AS Parent, " & _
                                      "CASE WHEN " & Recipient.Replace("Target", "editp.Target") & " THEN 'Y' ELSE 'N' END AS e, " & _
                                      "CASE WHEN " & Recipient.Replace("Target", "addp.Target") & " THEN 'Y' ELSE 'N' END AS a, " & _
                                      "CASE WHEN " & Recipient.Replace("Target", "secp.Target") & " THEN 'Y' ELSE 'N' END AS s " & _
                                  "FROM tblFMDirectoriesPermission viewp " & _
                                      "JOIN tblFMDirectoriesPermission editp ON editp.DirectoryPath=viewp.DirectoryPath " & _
                                      "JOIN tblFMDirectoriesPermission addp ON addp.DirectoryPath=viewp.DirectoryPath " & _
                                      "JOIN tblFMDirectoriesPermission secp ON secp.DirectoryPath=viewp.DirectoryPath " & _
                                  "WHERE viewp.RootID=" & RootID & _
                                      " AND editp.RootID=" & RootID & _
                                      " AND addp.RootID=" & RootID & _
                                      " AND secp.RootID=" & RootID & _
                                      " AND viewp.DirectoryPath != '' AND viewp.ParentDir  = " & SQLQuotes(currDir.TrimEnd("\"c), DBType.DBStringN) & _
                                      " AND viewp.Permission=4 AND " & Recipient.Replace("Target", "viewp.Target") & _
                                      " AND editp.Permission=2  AND addp.Permission=3 AND secp.Permission=1 ORDER BY Name"
        Dim dt2 As DataTable = Nothing
        ' Folder rows are added only when ExecSQLDR returns a positive count.
        If ExecSQLDR(strPerm, dt2, 240, False, "") > 0 Then
            For Each r2 As DataRow In dt2.Rows
                Dim r As DataRow
                r = dt.NewRow
                r("Type") = "folder"
                r("Name") = NZStr(r2("Name"), "")
                ' The link calls gotoFolder with Parent\Name, which is "\Name" for a top-level
                ' folder because its Parent is ''.
                r("Link") = "<a href='javascript:gotoFolder(" & Chr(34) & encodeForLink(r2("Parent") & "\" & r2("Name")) & Chr(34) & ",true)'>" & r2("Name") & "</a>"
                r("Size") = ""
                r("Desc") = "File Folder"
                r("Icon") = HttpContext.Current.Session("SkinPath") & "/Images/iFM/icons/folder.gif"
                r("Modified") = ""
                r("RelPath") = r2("DirectoryPath")
                r("RLink") = ""
                r("MLink") = ""
                r("SLink") = ""
                r("LLink") = ""
                r("DLink") = ""

                'Modify
                If NZStr(r2("e"), "") = "Y" Then
                    r("RLink") = "renameFolder.aspx?RootID=" & RootID & "&Folder=" & encodeForUrl(r2("Name")) & "&DirectoryPath=" & encodeForUrl(r2("Parent"))
                    r("MLink") = "moveFolder.aspx?RootID=" & RootID & "&Folder=" & encodeForUrl(r2("Name")) & "&DirectoryPath=" & encodeForUrl(r2("Parent"))
                    r("DLink") = "FM_deleteFolder.aspx?RootID=" & RootID & "&Folder=" & encodeForUrl(r2("Name")) & "&DirectoryPath=" & encodeForUrl(r2("Parent"))
                End If

                'Manage (Security)
                If NZStr(r2("s"), "") = "Y" Then
                    r("SLink") = "FM_editFolderPermissions.aspx?RootID=" & RootID & "&DirectoryPath=" & encodeForUrl(r2("DirectoryPath"))
                    r("LLink") = "viewFolderLog.aspx?RootID=" & RootID & "&Path=" & encodeForUrl(r2("DirectoryPath"))
                End If

                dt.Rows.Add(r)
            Next
        End If

        '--
        '-- FILES
        '--
        Dim rootDir As String = getRootDir(RootID)
        If Not isInsideRoot(rootDir, currDir) Then
            Response.Redirect("viewFolderMissing.htm")
            Exit Sub
        End If
        ' rootDir and currDir are joined with no separator added, the same way isInsideRoot
        ' combined them. GetFiles returns files only, since subfolders came from the query above.
        Dim dir As New System.IO.DirectoryInfo(rootDir & currDir)
        Dim files() As System.IO.FileInfo
        files = dir.GetFiles

        '--
        '-- Sort per Preference
        '--
        If IsNothing(Session("SortMode")) Then Session("SortMode") = "NameAsc"
        ' A missing SortMode is first set to "NameAsc" and kept in the session. Any value not
        ' listed leaves the files in the order GetFiles returned.
        Select Case NZStr(Session("SortMode"), "")
            Case "NameAsc" : Array.Sort(files, New FileCompareByNameAsc)
            Case "NameDesc" : Array.Sort(files, New FileCompareByNameDesc)
            Case "ModifiedAsc" : Array.Sort(files, New FileCompareByDateAsc)
            Case "ModifiedDesc" : Array.Sort(files, New FileCompareByDateDesc)
            Case "Type" : Array.Sort(files, New FileCompareByType)
            Case "SizeAsc" : Array.Sort(files, New FileCompareBySizeAsc)
            Case "SizeDesc" : Array.Sort(files, New FileCompareBySizeDesc)
        End Select

        '--
        '-- Directory Permissions
        '--
        Dim dPerm As Hashtable = Nothing
        Dim HaveSecurityPermission As Boolean = False
        Dim HaveAddPermission As Boolean = False
        Dim HaveEditPermission As Boolean = False
        ' The keys use the same codes as the folder query: "3" add, "2" edit, "1" security. If the
        ' lookup fails, all three flags stay False and files get no action links.
        If getDirectoryPermissions2(RootID, currDir, dPerm, getDirectoryPermissionInfo.Undefined, "") Then
            If dPerm("3") = "Y" Then HaveAddPermission = True
            If dPerm("2") = "Y" Then HaveEditPermission = True
            If dPerm("1") = "Y" Then HaveSecurityPermission = True
        End If

        For Each File As System.IO.FileInfo In files
            Dim r As DataRow
            r = dt.NewRow
            r("Type") = "file"
            r("Name") = NZStr(File.Name, "")
            ' Downloads go through FileUpload.ashx, using the root ID, current directory and file
            ' name.
            r("Link") = "<a href='FileUpload.ashx?Action=DownloadFile&RID=" & RootID & "&FID=" & encodeForUrl(currDir) & "&FN=" & encodeForUrl(File.Name) & "'>" & File.Name & "</a>"
            r("Size") = formatFileSize(File.Length)
            r("Desc") = getFriendlyFileTypeDesc(File.Extension)
            r("Icon") = getFileIcon(File.Extension, True)
            r("Modified") = formatFileModifiedDate(File.LastWriteTime, False)
            r("RelPath") = currDir

            'links 
            If HaveEditPermission Or HaveAddPermission Then
                ' Rename needs edit or add permission, while move and delete below need edit. The
                ' log link needs security, and SLink is always empty for files.
                r("RLink") = "renameFile.aspx?File=" & encodeForUrl(File.Name) & "&RootID=" & RootID & "&DirectoryPath=" & encodeForUrl(currDir)
            Else
                r("RLink") = ""
            End If

            If HaveEditPermission Then
                r("MLink") = "moveFile.aspx?File=" & encodeForUrl(File.Name) & "&RootID=" & RootID & "&DirectoryPath=" & encodeForUrl(currDir)
                r("DLink") = "deleteFile.aspx?File=" & encodeForUrl(File.Name) & "&RootID=" & RootID & "&DirectoryPath=" & encodeForUrl(currDir)
            Else
                r("MLink") = ""
                r("DLink") = ""
            End If
            r("SLink") = ""
            r("LLink") = ""
            If HaveSecurityPermission Then
                r("LLink") = "viewFileLog.aspx?File=" & encodeForUrl(File.Name) & "&RootID=" & RootID & "&Path=" & encodeForUrl(currDir)
            End If

            dt.Rows.Add(r)
        Next

        ' The table holds folders and files together, so pnlNoFiles shows only when both lists
        ' were empty.
        dgFiles.DataSource = dt
        dgFiles.DataBind()
        If (dt.Rows.Count = 0) Then pnlNoFiles.Visible = True Else pnlNoFiles.Visible = False
    End Sub

    ''' <summary>
    ''' Resolves both paths with GetFullPath, which collapses segments such as "..". It then accepts
    ''' the root itself or anything below it, ignoring case. The separator added to the prefix keeps
    ''' "C:\Root2" from counting as inside "C:\Root". An empty rootDir gives a base of ".", the
    ''' process's current directory.
    ''' </summary>
    Private Function isInsideRoot(ByVal rootDir As String, ByVal currDir As String) As Boolean
        Dim basePath As String = If(String.IsNullOrEmpty(rootDir), ".", rootDir)
        ' combined uses rootDir rather than basePath, so with an empty root only currDir is
        ' resolved. An empty result also becomes ".".
        Dim combined As String = rootDir & currDir
        If String.IsNullOrEmpty(combined) Then combined = "."
        ' Trailing separators are trimmed from both paths so that "C:\Root\" and "C:\Root" compare
        ' equal.
        Dim baseFull As String = System.IO.Path.GetFullPath(basePath).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
        Dim targetFull As String = System.IO.Path.GetFullPath(combined).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
        If String.Equals(targetFull, baseFull, StringComparison.OrdinalIgnoreCase) Then Return True
        Return targetFull.StartsWith(baseFull & System.IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
