Imports System.Data.SqlClient
''' <summary>
''' On postback, searches an index through OPENQUERY and keeps only hits whose directory is a
''' permitted root directory; on the first request it only tells the client it is ready.
''' </summary>
Public Class viewResult_internal
    Inherits BaseFMPage

    Private designerPlaceholderDeclaration As System.Object
    Public DirectoryPath As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The search runs only on postback and reads its inputs from hidden fields; the first
        ' request just registers readyForSearch.
        If Me.Page.IsPostBack = True Then
            ' The returned ID is placed unquoted as the first argument of OPENQUERY.
            Dim indexer As String = GetIndexerID(False)

            Dim strSQL As String
            Dim sqlSelect As String = "SELECT Directory, FileName, Rank, Write, Size, Characterization FROM"
            Dim sqlWhere As String = ""
            Dim sqlScope As String
            ' The session's RecipientString is appended as a raw condition inside the
            ' directory-permission subquery.
            Dim strRecipient As String = HttpContext.Current.Session("RecipientString")
            ' The file name filter is always applied; empty input gives "%%", which matches every
            ' name.
            Dim sFileName As String = "%" & NZStr(hFileName.Value, "").Replace("*", "%") & "%"
            Dim sContains As String = NZStr(hPhraseInFile.Value, "")
            Dim strPath As String
            Dim intRootID As Integer
            Dim strActualPath As String

            ' With a root, the physical path is the root directory plus the relative path, Read
            ' permission is checked, and the scope is a deep traversal of that folder including
            ' its subfolders; without a root, SCOPE() is used with no folder given.
            If Len(hRootID.Value) > 0 Then
                intRootID = NZInt(hRootID.Value, 0)
                strPath = hPath.Value

                strActualPath = GetRootDir(intRootID) & strPath
                Dim permissionInfo As haveDirectoryPermissionInfo
                If haveDirectoryPermissions2(intRootID, strPath, True, FMPermissions.Read, permissionInfo, "") = True Then
                    sqlScope = " SCOPE('DEEP TRAVERSAL OF """ & strActualPath & """')"
                Else
                    Me.rptResult.Visible = False
                    Me.dgFiles.Visible = False
                    Me.lblNoFiles.Visible = True
                    Me.lblNoFiles.Text = "<br /><br />You do not have permission to search in this directory."
                    Exit Sub
                End If
            Else
                sqlScope = " SCOPE()"
            End If
            ' "[" becomes "[[]" so brackets in the name are matched literally.
            sqlWhere = sqlWhere & " AND FileName LIKE " & SQLQuotes(sFileName, DBType.DBString).Replace("[", "[[]")
            If Len(sContains) > 0 Then
                ' ExactMatch is False only when hSearchType equals "false", ignoring case; in that
                ' case quotes are removed and the text is wrapped in double quotes, so annual
                ' "report" becomes "annual report".
                Dim ExactMatch As Boolean = (StrComp(hSearchType.Value, "false", CompareMethod.Text) <> 0)
                If ExactMatch = False Then sContains = """" & Microsoft.VisualBasic.Replace(sContains, """", "") & """"

                sqlWhere = sqlWhere & " AND CONTAINS(" & SQLQuotes(sContains, DBType.DBString) & ")"
            End If

            ' Substring(5) removes the first " AND " before WHERE is added.
            If Len(sqlWhere) > 0 Then sqlWhere = " WHERE " & sqlWhere.Substring(5)

            sqlSelect = sqlSelect & sqlScope & sqlWhere
            ' The index query is passed to OPENQUERY as a quoted literal, and each hit is joined
            ' to rows with Permission=4 whose root path plus directory path equals the hit's
            ' Directory. RootLen carries the root path length so the physical prefix can be cut
            ' off later, and hits are ordered by Rank, highest first.
            strSQL = "SELECT IDX.*, D.RootID, D.RootLen, D.RootName FROM OPENQUERY(" & indexer & "," & SQLQuotes(sqlSelect, DBType.DBString) & ") IDX INNER JOIN (SELECT D.RootID, LEN(R.RootPath) AS RootLen, R.RootName As RootName, R.RootPath + D.DirectoryPath AS p FROM tblFMDirectoriesPermission D INNER JOIN tblFMRoots R ON R.RootID=D.RootID WHERE D.Permission=4 AND " & strRecipient & ") D ON D.p = IDX.Directory ORDER BY IDX.Rank DESC"
            displayResults(strSQL)
        Else
            Page.RegisterStartupScript("readyForSearch", "<script type=""text/javascript"">readyForSearch();</script>")

        End If
    End Sub


    ''' <summary>
    ''' Maps each search hit to a display row: a download link, size, type, icon, summary and a path
    ''' relative to its root.
    ''' </summary>
    Private Sub displayResults(ByVal strSQL As String)
        Dim dtllRow As DataRow
        Dim dtResults As New DataTable

        dtResults.Columns.Add(New DataColumn("Type", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Name", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Link", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Size", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Desc", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Icon", GetType(String)))
        dtResults.Columns.Add(New DataColumn("SummaryLen", GetType(Integer)))
        dtResults.Columns.Add(New DataColumn("Summary", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Modified", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Directory", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Path", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Rank", GetType(String)))

        Dim dt As DataTable = Nothing

        If (ExecSQLDR(strSQL, dt, 240, False, "") <> 0) Then

            Dim strDir, strFileName As String
            Dim rwFile As DataRow
            Dim intRootLen As Integer
            Dim fullPath As String

            For Each rwFile In dt.Rows
                strFileName = NZStr(rwFile("FileName"), "")
                intRootLen = NZInt(rwFile("RootLen"), 0)
                ' The physical root prefix is removed, so with a root "D:\Share" (8 characters),
                ' "D:\Share\Reports" becomes "\Reports".
                strDir = NZStr(rwFile("Directory"), "").Substring(intRootLen)

                Dim strExt As String = System.IO.Path.GetExtension(strFileName)
                dtllRow = dtResults.NewRow
                dtllRow("Type") = "file"
                dtllRow("Name") = strFileName
                ' The query values are URL-encoded first, then the whole href is HTML-encoded for
                ' the attribute, which turns & into &amp;.
                dtllRow("Link") = "<a href='" & Server.HtmlEncode("FileUpload.ashx?Action=DownloadFile&RID=" & NZStr(rwFile("RootID"), "") & "&FID=" & Server.UrlEncode(strDir) & "&FN=" & Server.UrlEncode(strFileName)) & "'>" & Server.HtmlEncode(strFileName) & "</a>"
                dtllRow("Size") = formatFileSize(NZInt(rwFile("Size"), 0))
                dtllRow("Desc") = getFriendlyFileTypeDesc(strExt)
                dtllRow("Icon") = getFileIcon(strExt, True)
                dtllRow("Summary") = Server.HtmlEncode(NZStr(rwFile("Characterization"), ""))
                ' SummaryLen counts the HTML-encoded summary, so entities such as &amp; make it
                ' longer than the raw text.
                dtllRow("SummaryLen") = Len(dtllRow("Summary"))
                dtllRow("Modified") = formatFileModifiedDate(CDate(rwFile("Write")), False)
                dtllRow("Directory") = strDir
                fullPath = NZStr(rwFile("Directory"), "") & "\" & NZStr(rwFile("Filename"), "")
                ' The root name replaces the physical prefix, so "D:\Share\Reports\a.txt" under a
                ' root named Share is shown as "Share\Reports\a.txt".
                dtllRow("Path") = NZStr(rwFile("RootName"), "") & fullPath.Substring(intRootLen)
                dtllRow("Rank") = NZStr(rwFile("Rank"), "")

                dtResults.Rows.Add(dtllRow)
            Next
            Me.rptResult.DataSource = dtResults
            Me.rptResult.DataBind()
        End If

        Me.rptResult.Visible = True
        ' For zero rows, whether the query failed or matched nothing, the label gets its text
        ' here, since the markup default is not relied on.
        If dtResults.Rows.Count = 0 Then
            Me.lblNoFiles.Text = "No files were found."
            Me.lblNoFiles.Visible = True
        Else
            Me.lblNoFiles.Visible = False
        End If
        ' The parent script is always called, even when nothing was found.
        Page.RegisterStartupScript("ShowResults", "<script type=""text/javascript"">showFilesInParent();</script>")


    End Sub
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        '
        InitializeComponent()
    End Sub

End Class
