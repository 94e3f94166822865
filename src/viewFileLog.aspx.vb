Partial Public Class viewFileLog
    Inherits BaseFMPage

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Public DirectoryPath As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reads File, RootID and Path from the request, copies them into ViewState for the header that
    ''' displayResults builds, and assembles a query over tblFMAccessLog. The query runs only when
    ''' both File and RootID are given and the user has Read permission on the directory; otherwise
    ''' a message is shown and the method exits early.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim strWHERE As String
        Dim strFILE As String = NZStr(Request("File"), "")
        Dim strPATH As String
        Dim strROOT As String = NZStr(Request("RootID"), "")
        strPATH = NZStr(Request("Path"), "")


        ' These are stored before validation, so displayResults reads the raw request values when
        ' it writes the heading.
        ViewState("FileName") = strFILE
        ViewState("RootID") = strROOT
        ViewState("Path") = strPATH

        ' The LEFT JOIN keeps log rows whose RootID has no match in tblFMRoots; RootName is then
        ' null, and NZStr turns it into an empty string in displayResults.
        Dim strSQL As String = "SELECT l.DateTime, r.RootName, l.RootID, l.DirPath, l.FileName, l.LoginID, l.Action, l.Details "
        strSQL += "FROM tblFMAccessLog l "
        strSQL += "LEFT JOIN tblFMRoots r ON r.RootID=l.RootID "

        strWHERE = ""
        Dim objPermissionInfo As modFMCore.haveDirectoryPermissionInfo
        ' File and RootID must both be non-empty, but Path may be empty. CInt throws if RootID is
        ' not numeric.
        If Len(strFILE) > 0 And Len(strROOT) > 0 Then

            ' Permission is checked on the directory (root plus path), not on the file itself.
            If modFMCore.haveDirectoryPermissions2(CInt(strROOT), strPATH, True, FMPermissions.Read, objPermissionInfo, "") Then

                ' Each condition starts with " AND " so that the leading one can be trimmed later.
                ' RootID goes in as an integer, while the path and file name pass through
                ' SQLQuotes.
                strWHERE += " AND l.RootID = " & CInt(strROOT) & " AND l.DirPath = " & SQLQuotes(strPATH, modData.DBType.DBStringN) & " AND l.FileName = " & SQLQuotes(strFILE, modData.DBType.DBStringN)
            Else
                ' The repeater is hidden and the message shown before any query runs.
                rptResult.Visible = False
                lblNoLogs.Visible = True
                lblNoLogs.Text = "<br /><br />You do not have permission to view this access log."
                Exit Sub
            End If
        Else
            rptResult.Visible = False
            lblNoLogs.Visible = True
            lblNoLogs.Text = "<br /><br />File was not provided."
            Exit Sub
        End If



        If Len(strWHERE) > 0 Then
            ' Substring(5) drops the leading " AND ", which is five characters, so " AND l.RootID
            ' = 3 ..." becomes " WHERE l.RootID = 3 ...".
            strWHERE = " WHERE " & strWHERE.Substring(5)
        End If

        strSQL += strWHERE
        ' The arguments "d","d" give " ORDER BY  DateTime desc", so the newest entries come first.
        strSQL += getOrderByClause("d", "d")

        displayResults(strSQL)

    End Sub

    ''' <summary>
    ''' Runs the query and turns each log row into a display row with an icon path, user name,
    ''' action label, formatted date, full path and HTML-encoded details. It binds those rows to
    ''' rptResult, sets the heading from ViewState, and shows lblNoLogs when there are no rows.
    ''' </summary>
    Private Sub displayResults(strSQL As String)
        Dim tb As New DataTable
        Dim details As String
        tb.Columns.Add(New DataColumn("Icon", GetType(String)))
        tb.Columns.Add(New DataColumn("User", GetType(String)))
        tb.Columns.Add(New DataColumn("Action", GetType(String)))
        tb.Columns.Add(New DataColumn("Datetime", GetType(String)))
        tb.Columns.Add(New DataColumn("FileName", GetType(String)))
        tb.Columns.Add(New DataColumn("Directory", GetType(String)))
        tb.Columns.Add(New DataColumn("Path", GetType(String)))
        tb.Columns.Add(New DataColumn("Details", GetType(String)))
        ' Holds the length of the raw details text, measured before HTML encoding.
        tb.Columns.Add(New DataColumn("DetailsLen", GetType(String)))

        Dim dt As DataTable
        Dim skinPath As String
        skinPath = NZStr(Session("SkinPath"), "") & "/images/iFM/icons/"
        ' Both tables are keyed by the log's Action code. A code outside these six returns
        ' Nothing, so Icon becomes just skinPath and Action is empty.
        Dim htIcons As New Hashtable(6)
        htIcons("MF") = "ico_moveFile.png"
        htIcons("MD") = "ico_moveDir.png"
        htIcons("D") = "ico_download.png"
        htIcons("U") = "ico_upload.png"
        htIcons("XF") = "ico_deleteFile.png"
        htIcons("XD") = "ico_deleteDir.png"

        Dim htActions As New Hashtable(6)
        htActions("MF") = "Move/Rename File"
        htActions("MD") = "Move/Rename Directory"
        htActions("D") = "Download"
        htActions("U") = "Upload"
        htActions("XF") = "Delete File"
        htActions("XD") = "Delete Directory"

        Dim RootName As String = String.Empty
        dt = Nothing
        Dim rowOut As DataRow
        ' If ExecSQLDR returns False, no rows are added, and only the row-count check below runs,
        ' which shows lblNoLogs.
        If ExecSQLDR(strSQL, dt, 240, False, "") Then
            For Each dr As DataRow In dt.Rows
                details = NZStr(dr("Details"), "")

                rowOut = tb.NewRow

                rowOut("Icon") = skinPath + htIcons(dr("Action"))
                rowOut("User") = IGWebAppSecure.Main.GetUsername(CInt(dr("LoginID")))
                rowOut("Action") = htActions(dr("Action"))
                ' The format combines a 24-hour HH with the AM/PM designator tt.
                rowOut("Datetime") = Date.Parse(CStr(dr("Datetime"))).ToString("MMM dd, yy, HH:mm:ss tt")
                rowOut("Path") = NZStr(dr("RootName"), "") & NZStr(dr("DirPath"), "") & "\" & NZStr(dr("FileName"), "")
                rowOut("Details") = Server.HtmlEncode(details)
                rowOut("DetailsLen") = Len(details)
                rowOut("FileName") = NZStr(dr("FileName"), "")
                rowOut("Directory") = NZStr(dr("DirPath"), "") & "\"
                tb.Rows.Add(rowOut)

                ' This is overwritten on each row, so the heading uses the last row's root name;
                ' the WHERE filter limits all rows to one RootID.
                RootName = NZStr(dr("RootName"), "")
            Next

            rptResult.DataSource = tb
            rptResult.DataBind()

            ' For example, root "Docs" and path "\Reports" give "Docs:\Reports".
            Dim strPath As String = RootName & ":" & ViewState("Path")

            If Len(ViewState("FileName")) > 0 Then
                lblItem.Text = "Access Logs for " & Server.HtmlEncode(CStr(ViewState("FileName"))) & "<br /><span class='grey'>(" & Server.HtmlEncode(strPath) & ")</span>"
            End If
        End If
        ' This check also runs when the query failed, so the no-logs label appears in that case as
        ' well.
        If tb.Rows.Count = 0 Then
            lblNoLogs.Visible = True
        Else
            lblNoLogs.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Maps single-letter codes to columns. An unknown orderBy returns an empty string, meaning no
    ''' ordering; an unknown order leaves the column with the database's default direction.
    ''' </summary>
    Private Function getOrderByClause(orderBy As String, order As String) As String
        Dim strOrderBy As String = ""

        Select Case orderBy
            Case "a"
                strOrderBy = "Action"
            Case "d"
                strOrderBy = "DateTime"
            Case "u"
                strOrderBy = "LoginID"
            Case "p"
                strOrderBy = "DirPath"
            Case "f"
                strOrderBy = "FileName"
            Case Else
                Return ""
        End Select

        Select Case order
            Case "a"
                strOrderBy += " asc"
            Case "d"
                strOrderBy += " desc"
        End Select

        Return " ORDER BY  " & strOrderBy
    End Function

End Class
