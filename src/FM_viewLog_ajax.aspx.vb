Imports System.Data.SqlClient
Imports JsonFx.Json

''' <summary>
''' Filters the access log by the posted form fields, builds the SQL text, then hands it to
''' displayResults to fill the repeater.
''' </summary>
Public Class viewLog_ajax
    Inherits BaseFMPage

    Private designerPlaceholderDeclaration As System.Object
    Public DirectoryPath As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        '
        InitializeComponent()
    End Sub


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A missing form field becomes an empty string, and an empty string means that filter is
        ' not applied.
        Dim FileName As String = NZStr(Request.Form("File"), "")
        Dim rootID As String = NZStr(Request.Form("RootID"), "")
        Dim Path As String = NZStr(Request.Form("Path"), "")
        Dim UserLoginID As String = NZStr(Request.Form("LoginID"), "")
        Dim Action As String = NZStr(Request.Form("Action"), "")
        Dim sqlStartDate, sqlEndDate, strOrderBy, strOrder As String
        ' These four fields are read without NZStr, so they may be Nothing; VB's Len(Nothing)
        ' returns 0, so missing dates still skip their filters.
        sqlStartDate = Request.Form("StartDate")
        sqlEndDate = Request.Form("EndDate")
        strOrderBy = Request.Form("OrderBy")
        strOrder = Request.Form("Order")


        Dim SQL As String = "SELECT l.DateTime, r.RootName, l.RootID, l.DirPath, l.FileName, l.LoginID, l.Action, l.Details FROM tblFMAccessLog l LEFT JOIN tblFMRoots r ON r.RootID=l.RootID "
        ' Each condition is appended with a leading " AND "; the first one is cut off when the
        ' WHERE keyword is added further down.
        Dim WHERE As String = ""
        Dim UserID As Integer
        'define where statement:
        If Len(UserLoginID) > 0 Then
            ' The login name is turned into its numeric ID, which goes into the SQL as an integer
            ' rather than as quoted text.
            UserID = NZInt(IGWebAppSecure.Main.GetLoginID(UserLoginID), 0)
            WHERE = WHERE & " AND LoginID = " & UserID.ToString
        End If
        If Len(Action) > 0 Then WHERE = WHERE & " AND Action = " & SQLQuotes(Action, DBType.DBStringN)

        ' A date that cannot be parsed hides the repeater, shows the message and returns before
        ' any query runs.
        If Len(sqlStartDate) > 0 Then
            Dim dtStartDate As Date
            Try
                dtStartDate = Date.Parse(sqlStartDate)
            Catch ex As Exception
                Me.rptResult.Visible = False
                Me.lblNoFiles.Visible = True
                Me.lblNoFiles.Text = "<br /><br />The start date is not a valid date."
                Exit Sub
            End Try
            ' The date is rewritten in the invariant culture, for example "05 Mar 2024", so the
            ' server parses the same text whatever the page culture is; the bound starts at
            ' midnight and includes that day.
            WHERE = WHERE & " AND DateTime >= " & SQLQuotes(dtStartDate.ToString("dd MMM yyy", Globalization.CultureInfo.InvariantCulture), DBType.DBStringN)
        End If

        If Len(sqlEndDate) > 0 Then
            Dim dtEndDate As Date
            Try
                dtEndDate = Date.Parse(sqlEndDate)
            Catch ex As Exception
                Me.rptResult.Visible = False
                Me.lblNoFiles.Visible = True
                Me.lblNoFiles.Text = "<br /><br />The end date is not a valid date."
                Exit Sub
            End Try
            ' The end date covers the whole day: one day is added and the test is strict, so an
            ' end date of 5 Mar 2024 becomes DateTime < "06 Mar 2024" and includes entries from
            ' 23:59 on the 5th.
            WHERE = WHERE & " AND DateTime < " & SQLQuotes(dtEndDate.AddDays(1).ToString("dd MMM yyy", Globalization.CultureInfo.InvariantCulture), DBType.DBStringN)
        End If
        If Len(FileName) > 0 Then
            ' Each * becomes a SQL % and the whole text is wrapped in %, so "rep*.pdf" becomes
            ' "%rep%.pdf%" and matches anywhere in the name.
            Dim strPattern As String = "%" & FileName.Replace("*", "%") & "%"
            ' "[" is rewritten to "[[]" so a bracket in the name is matched literally and does not
            ' start a LIKE character class.
            WHERE = WHERE & " AND l.FileName LIKE " & SQLQuotes(strPattern, DBType.DBStringN).Replace("[", "[[]")
        End If
        Dim permissionInfo As haveDirectoryPermissionInfo
        ' A root filter is added only after a Read permission check on that root and path; the
        ' match is an exact DirPath, so subdirectories are not included.
        If Len(rootID) > 0 Then
            If haveDirectoryPermissions2(rootID, Path, True, FMPermissions.Read, permissionInfo, "") = True Then
                WHERE = WHERE & " AND l.RootID = " & CInt(rootID).ToString & " AND l.DirPath=" & SQLQuotes(Path, DBType.DBStringN)
            Else
                Me.rptResult.Visible = False
                Me.lblNoFiles.Visible = True
                Me.lblNoFiles.Text = "<br /><br />You do not have permission to search in this directory."
                Exit Sub
            End If
        End If

        ' Substring(5) removes the first " AND ", so " AND Action = x" becomes " WHERE Action =
        ' x"; with no filters the query has no WHERE at all.
        If Len(WHERE) > 0 Then WHERE = " WHERE " & WHERE.Substring(5)
        ' An unknown sort key adds nothing, and the rows come back in the server's order.
        SQL = SQL & WHERE & getOrderByClause(strOrderBy, strOrder)
        displayResults(SQL)
    End Sub
    ''' <summary>
    ''' Runs the query and turns each log row into a display row with an icon URL, a user name, a
    ''' readable action, a formatted time, a full path and HTML-encoded details.
    ''' </summary>
    Private Sub displayResults(ByVal strSQL As String)
        Dim dtllRow, rw As DataRow
        Dim dtResults As New DataTable
        dtResults.Columns.Add(New DataColumn("Icon", GetType(String)))
        dtResults.Columns.Add(New DataColumn("User", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Action", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Datetime", GetType(String)))
        dtResults.Columns.Add(New DataColumn("FileName", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Directory", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Path", GetType(String)))
        dtResults.Columns.Add(New DataColumn("Details", GetType(String)))
        dtResults.Columns.Add(New DataColumn("DetailsLen", GetType(String)))

        ' Icon URLs are relative to the skin path stored in the session.
        Dim iconsPath As String = NZStr(Session("SkinPath"), "") & "/images/iFM/icons/"

        ' The codes M and X share the entries for MF and XF; an unknown code looks up Nothing,
        ' which leaves the icon as the bare folder path and the action blank.
        Dim hashIcons As New Hashtable(6)
        hashIcons("MF") = "ico_moveFile.png"
        hashIcons("M") = "ico_moveFile.png"
        hashIcons("MD") = "ico_moveDir.png"
        hashIcons("D") = "ico_download.png"
        hashIcons("U") = "ico_upload.png"
        hashIcons("XF") = "ico_deleteFile.png"
        hashIcons("X") = "ico_deleteFile.png"
        hashIcons("XD") = "ico_deleteDir.png"

        Dim hashFriendlyActions As New Hashtable(6)
        hashFriendlyActions("MF") = "Move/Rename File"
        hashFriendlyActions("M") = "Move/Rename File"
        hashFriendlyActions("MD") = "Move/Rename Directory"
        hashFriendlyActions("D") = "Download"
        hashFriendlyActions("U") = "Upload"
        hashFriendlyActions("XF") = "Delete File"
        hashFriendlyActions("X") = "Delete File"
        hashFriendlyActions("XD") = "Delete Directory"

        Dim dt As DataTable = Nothing

        ' Rows are read only when ExecSQLDR returns non-zero; otherwise dtResults stays empty and
        ' the no-files label is shown.
        If (ExecSQLDR(strSQL, dt, 240, False, "") <> 0) Then


            Dim strDetails As String
            For Each rw In dt.Rows
                strDetails = NZStr(rw("Details"), "")

                dtllRow = dtResults.NewRow
                dtllRow("Icon") = iconsPath + hashIcons(rw("Action"))
                ' The user name is looked up separately for each row.
                dtllRow("User") = IGWebAppSecure.Main.GetUsername(CInt(rw("LoginID")))
                dtllRow("Action") = hashFriendlyActions(rw("Action"))
                ' Shows a 24-hour time with an AM/PM marker, for example "Mar 05, 24, 14:30:00
                ' PM".
                dtllRow("Datetime") = Date.Parse(rw("Datetime")).ToString("MMM dd, yy, HH:mm:ss tt")
                dtllRow("Path") = NZStr(rw("RootName"), "") & NZStr(rw("DirPath"), "") & "\" & NZStr(rw("FileName"), "")
                dtllRow("Details") = Server.HtmlEncode(strDetails)
                ' DetailsLen is the length of the raw text, not of the encoded text.
                dtllRow("DetailsLen") = Len(strDetails)
                dtllRow("FileName") = NZStr(rw("FileName"), "")
                dtllRow("Directory") = NZStr(rw("DirPath"), "") & "\"
                dtResults.Rows.Add(dtllRow)
            Next
            Me.rptResult.DataSource = dtResults
            Me.rptResult.DataBind()

        End If

        ' The label is shown for zero rows whether the query failed or simply matched nothing.
        If dtResults.Rows.Count = 0 Then
            Me.lblNoFiles.Visible = True
        Else
            Me.lblNoFiles.Visible = False
        End If
        ' The parent script is always called, even when nothing was found.
        Page.RegisterStartupScript("ShowResults", "<script type=""text/javascript"">showFilesInParent();</script>")

    End Sub

    ''' <summary>
    ''' Only the five one-letter keys reach SQL, each as a fixed column name. The order "a" adds
    ''' asc, "d" adds desc, and anything else adds no direction; for example ("d","d") gives " ORDER
    ''' BY  DateTime desc".
    ''' </summary>
    Private Function getOrderByClause(ByVal orderBy As String, ByVal order As String) As String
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
                strOrderBy = strOrderBy & " asc"
            Case "d"
                strOrderBy = strOrderBy & " desc"
        End Select

        Return " ORDER BY  " & strOrderBy
    End Function

End Class
