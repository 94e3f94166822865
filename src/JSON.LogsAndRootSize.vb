' Serves access-log rows and storage totals as JSON responses from a partial HTTP handler class
' that holds read-only session state. GetLog and GetLog2 build one SQL query over tblFMAccessLog
' with a WHERE filter for either a single file or a whole folder. They run it only after
' haveDirectoryPermissions2 grants Read on the root and path. GetRootSize walks every configured
' root on disk and totals its file sizes. Each method reads its inputs from the late-bound Data
' object, fills a DataTable, and sends that table as the Tbl member of an ExpandoObject through
' SendJSON_Dynamic.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Math
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports ValleRaFM
Imports iFileManager.iFileManagerFunctions
Imports iFileManager.modFMCore
Imports iFileManager.SharedMain
Imports System.Web.Caching
Imports System.Web.SessionState
Imports System.Data
Imports System.Net.WebRequestMethods
Imports System.Net.Mime.MediaTypeNames
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Telerik.Web.UI
Imports Telerik.Web

Partial Public Class JSON
    Implements System.Web.IHttpHandler, IReadOnlySessionState

#Region "Structures"
#End Region

#Region "Enumerations"
#End Region

    ''' <summary>
    ''' Takes RootID and optional DirPath and FN from Data. A non-empty FN selects the file branch,
    ''' filtered by root, path and file name; otherwise the folder branch filters by root and path
    ''' only. A failed permission check sends Error_Permissions and leaves before any query runs.
    ''' </summary>
    Private Sub GetLog(Data As Object)
        Dim fn As String = String.Empty
        Dim permissionInfo As New modFMCore.haveDirectoryPermissionInfo
        Dim RootID As Integer

        ' A missing or null RootID becomes 0.
        RootID = NZInt(Data.RootID, 0)
        Dim whereClause As String
        Dim DirPath As String = String.Empty
        whereClause = String.Empty
        Dim oDT As DataTable = Nothing

        ' HasProperty is checked first, so a request without DirPath or FN leaves the value empty
        ' instead of reading an absent member.
        If HasProperty(Data, "DirPath") Then
            DirPath = NZStr(Data.DirPath, "")
        End If

        If HasProperty(Data, "FN") Then
            fn = NZStr(Data.FN, "")
        End If

        ' The LEFT JOIN keeps log rows whose root no longer exists, with RootName null. The INNER
        ' JOIN drops rows whose LoginID has no match in vwCtcProles.
        Dim sSQL As String = "SELECT l.DateTime, r.RootName, l.RootID, l.DirPath, l.FileName, l.LoginID, l.Action, l.Details, PR.DisplayName " &
            "FROM tblFMAccessLog l LEFT JOIN tblFMRoots r ON r.RootID=l.RootID INNER JOIN vwCtcProles PR ON PR.LoginID = l.LoginID "

        ' An empty or absent FN falls through to the folder branch below.
        If Not String.IsNullOrEmpty(fn) Then
            fn = NZStr(Data.FN, "")
            If (Len(fn) > 0 And Len(RootID) > 0) Then
                If haveDirectoryPermissions2(RootID, DirPath, True, FMPermissions.Read, permissionInfo, "") Then
                    ' Every condition begins with " AND ", so conditions can be appended in any
                    ' order; the leading one is stripped when WHERE is added.
                    whereClause += " AND l.RootID = " & RootID & " AND l.DirPath=" & SQLQuotes(DirPath, DBType.DBStringN)
                    whereClause += " AND l.FileName = " & SQLQuotes(fn, DBType.DBStringN)
                Else
                    SharedMain.ModuleLog("GetLog() 10002: You do not have permission to view this access log.", modLogging.SeverityLvl.DebugInfo, False, False)
                    SendJSON(modJSON.ResultCodes.Error_Permissions, "You do not have permission to view this access log.", "", False, True)
                    Exit Sub
                End If
            Else
                SharedMain.ModuleLog("GetLog() 10003: File was not provided.", modLogging.SeverityLvl.DebugInfo, False, False)
                SendJSON(modJSON.ResultCodes.Error_Parameters, "File was not provided.", "", False, True)
            End If

            ' Substring(5) removes the first five characters, " AND ". For example, " AND l.RootID
            ' = 3 AND l.DirPath=..." becomes " WHERE l.RootID = 3 AND l.DirPath=...".
            If Len(whereClause) > 0 Then whereClause = " WHERE " & whereClause.Substring(5, whereClause.Length - 5) 'Where and & Substring(5)
            ' The ordering clause is appended after the filter, so it always ends the statement.
            sSQL = sSQL & whereClause & getOrderByClause("d", "d")

            ' The filled oDT is wrapped as Tbl on an ExpandoObject, which gives the client the
            ' same envelope as the other methods here.
            ExecSQLDR(sSQL, oDT, 240, False, "")
            Dim JSONRet As Object = New Dynamic.ExpandoObject
            JSONRet.Tbl = New JSONRetTbl(oDT, False)
            SendJSON_Dynamic(modJSON.ResultCodes.Success, "GetLog() for file: " & fn, JSONRet, False, True)
        Else
            ' Folder branch: it applies the same permission check but omits the FileName
            ' condition, so it returns every entry logged for that root and path.
            If Len(RootID) > 0 Then
                If haveDirectoryPermissions2(RootID, DirPath, True, FMPermissions.Read, permissionInfo, "") Then
                    whereClause += " AND l.RootID = " & RootID & " AND l.DirPath=" & SQLQuotes(DirPath, DBType.DBStringN)
                Else
                    SharedMain.ModuleLog("GetLog() 10004: You do not have permission to view this access log.", modLogging.SeverityLvl.DebugInfo, False, False)
                    SendJSON(modJSON.ResultCodes.Error_Permissions, "You do not have permission to view this access log.", "", False, True)
                    Exit Sub
                End If
            Else
                SharedMain.ModuleLog("GetLog() 10005: Path was not provided.", modLogging.SeverityLvl.DebugInfo, False, False)
                SendJSON(modJSON.ResultCodes.Error_Parameters, "Path was not provided.", "", False, True)
            End If

            If Len(whereClause) > 0 Then whereClause = whereClause & " WHERE " & whereClause.Substring(5, whereClause.Length - 5) 'Where and & Substring(5)
            sSQL = sSQL & whereClause & getOrderByClause("d", "d")

            ExecSQLDR(sSQL, oDT, 240, False, "")
            Dim JSONRet As Object = New Dynamic.ExpandoObject
            JSONRet.Tbl = New JSONRetTbl(oDT, False)
            SharedMain.ModuleLog("GetLog() for folder.", modLogging.SeverityLvl.DebugInfo, False, False)
            SendJSON_Dynamic(modJSON.ResultCodes.Success, "GetLog() for Folder.", JSONRet, False, True)
        End If

    End Sub

    ''' <summary>
    ''' Same flow as GetLog, except that the root comes from a DirID looked up in tblFMDirs. DirPath
    ''' and FN are still read from Data, not from the folder's row.
    ''' </summary>
    Private Sub GetLog2(Data As Object)
        Dim fn As String = String.Empty
        Dim permissionInfo As New modFMCore.haveDirectoryPermissionInfo
        Dim DirPath As String = String.Empty
        Dim whereClause As String = String.Empty
        Dim oDT As DataTable = Nothing
        Dim DirID As Integer
        Dim RootID As Integer

        ' A missing or null DirID becomes 0 before it is placed in the lookup query.
        DirID = NZInt(Data.DirID, 0)

        ' The scalar result is assigned to an Integer, and that RootID drives both the permission
        ' check and the filter.
        RootID = ExecSQLScalar("SELECT RootID FROM tblFMDirs WHERE DirID = " & DirID & ";", 240, False, "")

        If HasProperty(Data, "DirPath") Then
            DirPath = NZStr(Data.DirPath, "")
        End If

        If HasProperty(Data, "FN") Then
            fn = NZStr(Data.FN, "")
        End If

        Dim sSQL As String = "SELECT l.DateTime, r.RootName, l.RootID, l.DirPath, l.FileName, l.LoginID, l.Action, l.Details, PR.DisplayName " &
            "FROM tblFMAccessLog l LEFT JOIN tblFMRoots r ON r.RootID=l.RootID INNER JOIN vwCtcProles PR ON PR.LoginID = l.LoginID "

        ' As in GetLog, a non-empty FN selects the single-file log; otherwise the whole folder's
        ' log is returned.
        If Not String.IsNullOrEmpty(fn) Then
            fn = NZStr(Data.FN, "")
            If (Len(fn) > 0 And Len(RootID) > 0) Then
                If haveDirectoryPermissions2(RootID, DirPath, True, FMPermissions.Read, permissionInfo, "") Then
                    whereClause += " AND l.RootID = " & RootID & " AND l.DirPath=" & SQLQuotes(DirPath, DBType.DBStringN)
                    whereClause += " AND l.FileName = " & SQLQuotes(fn, DBType.DBStringN)
                Else
                    SharedMain.ModuleLog("GetLog() 10002: You do not have permission to view this access log.", modLogging.SeverityLvl.DebugInfo, False, False)
                    SendJSON(modJSON.ResultCodes.Error_Permissions, "You do not have permission to view this access log.", "", False, True)
                    Exit Sub
                End If
            Else
                SharedMain.ModuleLog("GetLog() 10003: File was not provided.", modLogging.SeverityLvl.DebugInfo, False, False)
                SendJSON(modJSON.ResultCodes.Error_Parameters, "File was not provided.", "", False, True)
            End If

            ' Drops the leading " AND " (five characters) and prefixes " WHERE ", just as in
            ' GetLog.
            If Len(whereClause) > 0 Then whereClause = " WHERE " & whereClause.Substring(5, whereClause.Length - 5) 'Where and & Substring(5)
            sSQL = sSQL & whereClause & getOrderByClause("d", "d")

            ExecSQLDR(sSQL, oDT, 240, False, "")
            Dim JSONRet As Object = New Dynamic.ExpandoObject
            JSONRet.Tbl = New JSONRetTbl(oDT, False)
            SendJSON_Dynamic(modJSON.ResultCodes.Success, "GetLog() for file: " & fn, JSONRet, False, True)
        Else
            ' Folder branch: it filters on the looked-up RootID and the supplied DirPath.
            If Len(RootID) > 0 Then
                If haveDirectoryPermissions2(RootID, DirPath, True, FMPermissions.Read, permissionInfo, "") Then
                    whereClause += " AND l.RootID = " & RootID & " AND l.DirPath=" & SQLQuotes(DirPath, DBType.DBStringN)
                Else
                    SharedMain.ModuleLog("GetLog() 10004: You do not have permission to view this access log.", modLogging.SeverityLvl.DebugInfo, False, False)
                    SendJSON(modJSON.ResultCodes.Error_Permissions, "You do not have permission to view this access log.", "", False, True)
                    Exit Sub
                End If
            Else
                SharedMain.ModuleLog("GetLog() 10005: Path was not provided.", modLogging.SeverityLvl.DebugInfo, False, False)
                SendJSON(modJSON.ResultCodes.Error_Parameters, "Path was not provided.", "", False, True)
            End If

            If Len(whereClause) > 0 Then whereClause = whereClause & " WHERE " & whereClause.Substring(5, whereClause.Length - 5) 'Where and & Substring(5)
            sSQL = sSQL & whereClause & getOrderByClause("d", "d")

            ' Results go out with the same Tbl envelope and success code as the file branch.
            ExecSQLDR(sSQL, oDT, 240, False, "")
            Dim JSONRet As Object = New Dynamic.ExpandoObject
            JSONRet.Tbl = New JSONRetTbl(oDT, False)
            SharedMain.ModuleLog("GetLog() for folder.", modLogging.SeverityLvl.DebugInfo, False, False)
            SendJSON_Dynamic(modJSON.ResultCodes.Success, "GetLog() for Folder.", JSONRet, False, True)
        End If

    End Sub

    ''' <summary>
    ''' Reads every root from tblFMRoots, sums the lengths of all files beneath each RootPath, and
    ''' returns one row per root with RootName and Size. The Unit property on Data scales the
    ''' result.
    ''' </summary>
    Private Sub GetRootSize(Data As Object)
        Dim taRoots As DataTable = Nothing

        ' No filter is applied, so every configured root is measured regardless of the caller's
        ' permissions on it.
        ExecSQLDR("SELECT RootPath, RootName FROM tblFMRoots", taRoots, 240, False, "")

        Dim retTable As New DataTable

        ' With no roots, the table is sent with neither columns nor rows.
        If taRoots.Rows.Count > 0 Then
            retTable.Columns.Add(New DataColumn("RootName", GetType(String)))
            retTable.Columns.Add(New DataColumn("Size", GetType(Int64)))
            For Each rowRoots As DataRow In taRoots.Rows
                ' The total is reset for each root, so sizes never carry over between rows.
                Dim TotalSize As Int64 = 0
                ' SearchAllSubDirectories walks the whole tree under the root, so run time grows
                ' with the number of files; "*.*" matches every file.
                For Each ff As String In My.Computer.FileSystem.GetFiles(NZStr(rowRoots("RootPath"), ""), FileIO.SearchOption.SearchAllSubDirectories, "*.*")
                    Dim fi As New FileInfo(ff)
                    ' Int64 keeps totals past 2 GB from overflowing.
                    TotalSize += fi.Length
                Next
                Dim nRow As DataRow = retTable.NewRow
                nRow("RootName") = NZStr(rowRoots("RootName"), "")
                ' Without a Unit property, or with any unit other than MB or GB (compared
                ' ignoring case), Size is in bytes.
                If HasProperty(Data, "Unit") Then
                    If String.Compare(NZStr(Data.Unit, ""), "MB", True) = 0 Then
                        ' Units are decimal, not 1024-based. For example, 3,500,000,000 bytes
                        ' gives 3500 for MB and 3.5 for GB. The Int64 column holds only whole
                        ' numbers, so the fraction is not kept.
                        nRow("Size") = TotalSize / (1000 * 1000)
                    ElseIf String.Compare(NZStr(Data.Unit, ""), "GB", True) = 0 Then
                        ' The divisor 1000 * 1000 * 1000 still fits in an Integer, so the constant
                        ' itself does not overflow.
                        nRow("Size") = TotalSize / (1000 * 1000 * 1000)
                    Else
                        nRow("Size") = TotalSize
                    End If
                Else
                    nRow("Size") = TotalSize
                End If
                retTable.Rows.Add(nRow)
            Next
        End If

        ' The table is returned under Tbl with a Success code, the same shape the log methods use.
        Dim JSONRet As Object = New Dynamic.ExpandoObject
        JSONRet.Tbl = New JSONRetTbl(retTable, False)
        SendJSON_Dynamic(modJSON.ResultCodes.Success, "Total Space Usage", JSONRet, False, True)
    End Sub

End Class
