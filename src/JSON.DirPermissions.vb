Imports System.Web
Imports iFileManager.modData
Imports iFileManager.modJSON
Imports iFileManager.modLogging

Partial Public Class JSON
    Implements System.Web.IHttpHandler
    Implements System.Web.SessionState.IReadOnlySessionState

#Region "Public Methods"

    Private Sub UpdDirPermissions(Data As Object)
        Dim DirID As Integer = NZInt(Data.DirID, 0)
        Dim SQL As String = String.Empty
        ' The seed row (ID 1, IsLoginID 1, permission 1) is always part of @Tbl. UNION drops
        ' duplicate rows, so a code added by several flags, such as 4, appears once per grantee.
        SQL = "SET NOCOUNT ON; DECLARE @DirID int; SET @DirID= " & SQLQuotes(DirID, DBType.DBNumeric) & "; DECLARE @Tbl TABLE (FMGroupIDOrLoginID int, IsLoginID bit, Permission int); INSERT INTO @Tbl(FMGroupIDOrLoginID,IsLoginID,Permission) SELECT FMGroupIDOrLoginID,IsLoginID,Permission FROM " & _
        "(SELECT 1 FMGroupIDOrLoginID, 1 IsLoginID, 1 Permission "
        ' Each flag expands into fixed permission codes. For example, Edit=1 adds codes 4 and 2,
        ' Add=1 adds 4 and 3, and Security=1 adds 5, 4, 2 and 1.
        For Each DirPermission In Data.DirPermissions
            If NZInt(DirPermission.Security, 0) = 1 Then
                SQL &= "UNION SELECT " & SQLQuotes(DirPermission.FMGroupIDOrLoginID, DBType.DBNumeric) & ", " & IIf(DirPermission.IsLoginID = True, 1, 0) & ", 5 "
                SQL &= "UNION SELECT " & SQLQuotes(DirPermission.FMGroupIDOrLoginID, DBType.DBNumeric) & ", " & IIf(DirPermission.IsLoginID = True, 1, 0) & ", 4 "
                SQL &= "UNION SELECT " & SQLQuotes(DirPermission.FMGroupIDOrLoginID, DBType.DBNumeric) & ", " & IIf(DirPermission.IsLoginID = True, 1, 0) & ", 2 "
                SQL &= "UNION SELECT " & SQLQuotes(DirPermission.FMGroupIDOrLoginID, DBType.DBNumeric) & ", " & IIf(DirPermission.IsLoginID = True, 1, 0) & ", 1 "
            End If
            If NZInt(DirPermission.Edit, 0) = 1 Then
                SQL &= "UNION SELECT " & SQLQuotes(DirPermission.FMGroupIDOrLoginID, DBType.DBNumeric) & ", " & IIf(DirPermission.IsLoginID = True, 1, 0) & ", 4 "
                SQL &= "UNION SELECT " & SQLQuotes(DirPermission.FMGroupIDOrLoginID, DBType.DBNumeric) & ", " & IIf(DirPermission.IsLoginID = True, 1, 0) & ", 2 "
            End If
            If NZInt(DirPermission.Add, 0) = 1 Then
                SQL &= "UNION SELECT " & SQLQuotes(DirPermission.FMGroupIDOrLoginID, DBType.DBNumeric) & ", " & IIf(DirPermission.IsLoginID = True, 1, 0) & ", 4 "
                SQL &= "UNION SELECT " & SQLQuotes(DirPermission.FMGroupIDOrLoginID, DBType.DBNumeric) & ", " & IIf(DirPermission.IsLoginID = True, 1, 0) & ", 3 "
            End If
            If NZInt(DirPermission.View, 0) = 1 Then
                SQL &= "UNION SELECT " & SQLQuotes(DirPermission.FMGroupIDOrLoginID, DBType.DBNumeric) & ", " & IIf(DirPermission.IsLoginID = True, 1, 0) & ", 4 "
            End If
            If NZInt(DirPermission.Share, 0) = 1 Then
                SQL &= "UNION SELECT " & SQLQuotes(DirPermission.FMGroupIDOrLoginID, DBType.DBNumeric) & ", " & IIf(DirPermission.IsLoginID = True, 1, 0) & ", 4 "
                SQL &= "UNION SELECT " & SQLQuotes(DirPermission.FMGroupIDOrLoginID, DBType.DBNumeric) & ", " & IIf(DirPermission.IsLoginID = True, 1, 0) & ", 5 "
            End If
        Next
        ' Closes the derived table, so from here on @Tbl holds the complete target set for every
        ' folder the batch touches.
        SQL &= ") Res; "
        ' The delete removes only rows with FromAD = 0 that are missing from @Tbl, so FromAD rows
        ' are kept. The insert then adds the @Tbl rows that do not exist yet.
        If Not Data.ApplyAll Then 'delete ootb perms not in our @tbl and add new ones
            SQL &= "DELETE F FROM tblFMDirPermissions F LEFT OUTER JOIN @Tbl T ON F.DirID=@DirID AND F.FMGroupIDOrLoginID=T.FMGroupIDOrLoginID AND F.IsLoginID=T.IsLoginID AND F.Permission=T.Permission " & _
                   "WHERE T.FMGroupIDOrLoginID IS NULL AND F.FromAD = 0 AND F.DirID = @DirID; " & _
                   "INSERT INTO tblFMDirPermissions (DirID,FMGroupIDOrLoginID,IsLoginID,Permission) SELECT @DirID,T.FMGroupIDOrLoginID,T.IsLoginID,T.Permission FROM @Tbl T LEFT OUTER JOIN tblFMDirPermissions F ON @DirID=F.DirID AND T.FMGroupIDOrLoginID=F.FMGroupIDOrLoginID AND T.IsLoginID=F.IsLoginID AND T.Permission=F.Permission " & _
                   "WHERE F.DirID IS NULL;"
        Else
            Dim DT As DataTable = Nothing
            Dim DirPath As String = String.Empty
            Dim RootID As Integer = 0
            ' A count of zero or less means there is no folder row. The error is sent and no SQL
            ' runs.
            If ExecSQLDR("SELECT DirectoryPath, RootID FROM tblFMDirs WHERE DirID = " & DirID, DT, 240, False, "") <= 0 Then
                SendJSON(ResultCodes.Error_Parameters, "Directory not found.", "", False, True)
                Exit Sub
            End If
            RootID = NZInt(DT.Rows(0)("RootID"), 0)
            DirPath = NZStr(DT.Rows(0)("DirectoryPath"), "")
            DT.Clear()
            ' Selects the folder and its descendants: paths equal to DirPath or starting with
            ' DirPath & "\". "[" is escaped first so the brackets added for "_" and "%" are not
            ' escaped again. For example, "\A_B" gives the pattern "\A[_]B\%", which matches
            ' "\A_B\C" but not "\AxB\C".
            ExecSQLDR("SELECT DirID FROM tblFMDirs WHERE (DirectoryPath = " & SQLQuotes(DirPath, DBType.DBStringN) & " OR DirectoryPath LIKE " & SQLQuotes(DirPath.Replace("[", "[[]").Replace("_", "[_]").Replace("%", "[%]") & "\%", DBType.DBStringN) & ") AND RootID = " & RootID, DT, 240, False, "")
            For Each DR As DataRow In DT.Rows
                ' Repeats the delete and insert pair for each folder, with its DirID written in as
                ' a literal. Every folder shares the same @Tbl.
                SQL = SQL & "DELETE F FROM tblFMDirPermissions F LEFT OUTER JOIN @Tbl T ON F.DirID=" & NZInt(DR("DirID"), 0) & " AND F.FMGroupIDOrLoginID=T.FMGroupIDOrLoginID AND F.IsLoginID=T.IsLoginID AND F.Permission=T.Permission " & _
                   "WHERE T.FMGroupIDOrLoginID IS NULL AND F.FromAD = 0 AND F.DirID = " & NZInt(DR("DirID"), 0) & "; " & _
                   "INSERT INTO tblFMDirPermissions (DirID,FMGroupIDOrLoginID,IsLoginID,Permission) SELECT " & NZInt(DR("DirID"), 0) & ",T.FMGroupIDOrLoginID,T.IsLoginID,T.Permission FROM @Tbl T LEFT OUTER JOIN tblFMDirPermissions F ON " & NZInt(DR("DirID"), 0) & "=F.DirID AND T.FMGroupIDOrLoginID=F.FMGroupIDOrLoginID AND T.IsLoginID=F.IsLoginID AND T.Permission=F.Permission " & _
                   "WHERE F.DirID IS NULL;"
            Next
        End If
        ' Logs the complete batch at debug level before it runs.
        SharedMain.ModuleLog(SQL, SeverityLvl.DebugInfo, False, False)
        ExecSQLNonQuery(SQL, 240, False, "")
        ' Success is reported after the batch call, whatever number of rows it changed.
        SendJSON(ResultCodes.Success, "Permission settings updated successfully.", "", False, True)
    End Sub

#End Region

End Class
