Option Explicit On

Imports IGWebAppSecure

''' <summary>
''' Shows the access log for one folder of one root, and only after the caller passes the directory
''' permission check below.
''' </summary>
Public Class viewFolderLog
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

    Public DirectoryPath As String

    ''' <summary>
    ''' Reads RootID and Path from the request and saves both in ViewState for displayResults. It
    ''' builds a log query limited to that folder, or shows a message instead of the repeater and
    ''' stops.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '--
        '-- Validate Parameters
        '--
        Dim RootID As String = NZStr(Request("RootID"), "")
        Dim Path As String = NZStr(Request("Path"), "")
        Me.ViewState("RootID") = RootID
        Me.ViewState("Path") = Path

        '--
        '-- Display the Access Log
        '--  -- Permissions: Modify Permission or higher (Security Permission)
        '--
        Dim strSQL As String = _
        "SELECT l.DateTime, r.RootName, l.RootID, l.DirPath, l.FileName, l.LoginID, l.Action, l.Details" & _
          " FROM tblFMAccessLog l" & _
               " LEFT JOIN tblFMRoots r ON r.RootID=l.RootID "

        Dim strPerm As String = ""
        Dim permissionInfo As New haveDirectoryPermissionInfo
        ' An empty RootID ends the request here with a message. Path may be empty.
        If Len(RootID) > 0 Then
            ' The check asks for Read permission on the folder. On failure the repeater is hidden
            ' and the method returns before any query runs.
            If haveDirectoryPermissions2(RootID, Path, True, FMPermissions.Read, permissionInfo, "") Then
                'Only allow Modify and higher to see the access log
                strPerm = strPerm & " AND l.RootID = " & CInt(RootID) & " AND l.DirPath=" & SQLQuotes(Path, DBType.DBStringN)
            Else
                'They are seeing nothing.
                rptResult.Visible = False
                lblNoLogs.Visible = True
                lblNoLogs.Text = "<br /><br />You do not have permission to view this access log."
                Exit Sub
            End If
        Else
            rptResult.Visible = False
            lblNoLogs.Visible = True
            lblNoLogs.Text = "<br /><br />Path was not provided."
            Exit Sub
        End If

        ' Other branches have returned, so strPerm starts with the five characters " AND ", which
        ' Substring(5) drops: " AND l.RootID = 7 AND ..." becomes " WHERE l.RootID = 7 AND ...".
        If Len(strPerm) > 0 Then
            'Modify permission or higher. Allow to see the access log.
            strPerm = " WHERE " & strPerm.Substring(5)
        End If

        '-- Order By
        strSQL = strSQL & strPerm & getOrderByClause("d", "d")

        ' getOrderByClause("d","d") appends " ORDER BY  DateTime desc", so the newest entries are
        ' listed first.
        displayResults(strSQL)
    End Sub

    ''' <summary>
    ''' Runs the log query and turns each database row into a row of display strings for rptResult.
    ''' Every column is String, including DetailsLen.
    ''' </summary>
    Private Sub displayResults(ByVal strSQL As String)
        'set up columns in the datatable
        Dim dt As New DataTable
        Dim da As DataColumn
        da = New DataColumn("Icon", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("User", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("Action", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("Datetime", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("FileName", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("Directory", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("Path", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("Details", GetType(System.String))
        dt.Columns.Add(da)
        da = New DataColumn("DetailsLen", GetType(System.String))
        dt.Columns.Add(da)
        da = Nothing

        Dim dt2 As DataTable
        Dim logline As String
        Dim r2 As DataRow
        Dim r As DataRow
        Dim strRoot As String = String.Empty
        Dim logdetail As String
        ' Both maps below are keyed by the Action code stored in the log. "X" and "XF" share the
        ' delete-file icon and label.
        Dim iconsPath As String = NZStr(Session("SkinPath"), "") & "/images/iFM/icons/"
        Dim iconsArr As New Hashtable(6)
        iconsArr("MF") = "ico_moveFile.png"
        iconsArr("MD") = "ico_moveDir.png"
        iconsArr("D") = "ico_download.png"
        iconsArr("U") = "ico_upload.png"
        iconsArr("XF") = "ico_deleteFile.png"
        iconsArr("X") = "ico_deleteFile.png"
        iconsArr("XD") = "ico_deleteDir.png"

        Dim actionArr As New Hashtable(6)
        actionArr("MF") = "Move/Rename File"
        actionArr("MD") = "Move/Rename Directory"
        actionArr("D") = "Download"
        actionArr("U") = "Upload"
        actionArr("XF") = "Delete File"
        actionArr("X") = "Delete File"
        actionArr("XD") = "Delete Directory"

        dt2 = Nothing
        ' Rows are read only when ExecSQLDR returns nonzero. Otherwise dt stays empty and the
        ' no-logs label is shown below.
        If ExecSQLDR(strSQL, dt2, 240, False, "") <> 0 Then
            For Each r2 In dt2.Rows
                logdetail = NZStr(r2("Details"), "")
                '--
                '-- Build String to Display
                '--
                r = dt.NewRow
                r("Icon") = iconsPath + iconsArr(r2("Action"))
                r("User") = Main.GetUsername(CInt(r2("LoginID")))
                r("Action") = actionArr(r2("Action"))
                r("Datetime") = DateTime.Parse(r2("Datetime")).ToString("MMM dd, yy, HH:mm:ss tt")
                ' Joins root name, directory path and file name with a backslash. For example,
                ' RootName "Docs", DirPath "\Reports" and FileName "a.txt" give
                ' "Docs\Reports\a.txt".
                r("Path") = NZStr(r2("RootName"), "") & NZStr(r2("DirPath"), "") & "\" & NZStr(r2("FileName"), "")
                ' Details is HTML-encoded for display, while DetailsLen counts the raw text.
                r("Details") = Server.HtmlEncode(logdetail)
                r("DetailsLen") = Len(logdetail)
                r("FileName") = NZStr(r2("FileName"), "")
                r("Directory") = NZStr(r2("DirPath"), "") & "\"
                dt.Rows.Add(r)
                ' Every row has the RootID from the WHERE clause, so overwriting strRoot on each
                ' pass leaves that root's name for the heading.
                strRoot = NZStr(r2("RootName"), "")

            Next
            rptResult.DataSource = dt
            rptResult.DataBind()
            logline = Server.HtmlEncode(strRoot & ":" & Me.ViewState("Path"))
            ' The heading is set only when the query returned rows, and it is built from the
            ' HTML-encoded root name and path.
            If Len(Me.ViewState("RootID")) > 0 Then lblItem.Text = "Access Logs <br /><span class='grey'>For " & logline & "</span>"
        End If
        ' lblNoLogs shows whenever no rows were added, whether the query found nothing or
        ' ExecSQLDR returned zero.
        If dt.Rows.Count = 0 Then lblNoLogs.Visible = True Else lblNoLogs.Visible = False
    End Sub

    ''' <summary>
    ''' Maps a one-letter column code and a direction code to an ORDER BY clause. An unknown column
    ''' code returns "" so no ordering is added. An unknown direction adds no keyword, which leaves
    ''' the database default of ascending. For example, ("u","a") gives " ORDER BY  LoginID asc".
    ''' </summary>
    Private Function getOrderByClause(ByVal orderBy As String, ByVal order As String) As String
        Dim strOrderBy As String = ""
        '-- Orderby
        Select Case orderBy
            Case "a" : strOrderBy = "Action"
            Case "d" : strOrderBy = "DateTime"
            Case "u" : strOrderBy = "LoginID"
            Case "p" : strOrderBy = "DirPath"
            Case "f" : strOrderBy = "FileName"
            Case Else : Return ""
        End Select

        '-- Order
        Select Case order
            Case "a" : strOrderBy = strOrderBy & " asc"
            Case "d" : strOrderBy = strOrderBy & " desc"
        End Select

        Return " ORDER BY  " & strOrderBy
    End Function
End Class
