' Writes log lines to text files under the folder named by the LogPath app setting, one file per
' category and day, and records error-level entries in tblMainLogs. Lower SeverityLvl values are
' more severe. The three error levels always reach the text file, while informational levels
' depend on _DebugLvl or a force flag. LogRequestParamAllKeys dumps the current request's
' parameters and body into a file of its own. The private writers drop any file error silently.
Imports System.Web
Imports IGWebAppSecure
Imports System.Configuration

Public Module modLogging

    Friend Enum SeverityLvl
        InfoOnly = 200
        DebugInfo = 150
        ErrorLogOnly = 100
        ErrorNotify = 50
        ErrorNotifyUrgent = 0
    End Enum

    Friend LogDir As String = ConfigurationManager.AppSettings("LogPath")
    ''' <summary>
    ''' Compared with the severity in Log. At 999 every level, including InfoOnly (200), is written
    ''' to text.
    ''' </summary>
    Friend _DebugLvl As Integer = 999
    Friend Sub LogToTxtRAW(ByVal LogModuleCategory As String, ByVal LogData As String, ByVal IsCSV As Boolean)
        ' The file name is "_" plus the category, then the day in "d MMM yyyy" form, with a .csv
        ' or .txt extension. The data is appended unchanged, with no timestamp or line break.
        Dim fullLogPath As String = LogDir & "\" & "_" & LogModuleCategory & "_" & Format(Today, "d MMM yyyy") & IIf(IsCSV, ".csv", ".txt")
        _LogToTxtRAW(LogData, fullLogPath)
    End Sub
    Friend Sub Log(ByVal LogModuleCategory As String, ByVal LogData As String, ByVal NotifySeverityLevel As SeverityLvl, ByVal ForceLogToTxtFile As Boolean, Optional ByVal ForceDoNotLogToDB As Boolean = False)
        Dim fullLogPath As String = LogDir & "\" & "_" & LogModuleCategory & "_" & Format(Today, "d MMM yyyy") & ".txt"

        If ForceDoNotLogToDB Then
            ' An entry kept out of the database is always written to the text file instead.
            ForceLogToTxtFile = True
        End If

        Select Case NotifySeverityLevel
            Case SeverityLvl.ErrorLogOnly
                _LogToTxt("ErrorLogOnly" & vbCrLf & LogData, fullLogPath)
            Case SeverityLvl.ErrorNotify
                _LogToTxt("ErrorNotify" & vbCrLf & LogData, fullLogPath)
            Case SeverityLvl.ErrorNotifyUrgent
                _LogToTxt("!!! ErrorNotifyUrgent" & vbCrLf & LogData, fullLogPath)
            Case Else
                ' Example: DebugInfo (150) with _DebugLvl lowered to 100 is skipped unless
                ' ForceLogToTxtFile is set.
                If ForceLogToTxtFile OrElse (_DebugLvl >= NotifySeverityLevel) Then _LogToTxt(LogData, fullLogPath)
        End Select

        ' Only ErrorLogOnly (100), ErrorNotify (50) and ErrorNotifyUrgent (0) reach the database.
        If NotifySeverityLevel <= SeverityLvl.ErrorLogOnly AndAlso Not ForceDoNotLogToDB Then
            Call ExecSQLNonQuery("INSERT INTO tblMainLogs (LogBy,LogModuleCategory,Details,NotifySeverityLvl) VALUES (" & Main.GetCurrentLoginID & "," & SQLQuotes(LogModuleCategory, DBType.DBStringN) & "," & SQLQuotes(LogData, DBType.DBStringN) & "," & NotifySeverityLevel & ")", 240, False, "")
        End If

    End Sub

    Friend Sub LogRequestParamAllKeys(ByVal LogModuleCategory As String, Optional ByVal LogMsg As String = "", Optional ByVal LogContent As Boolean = True)
        On Error Resume Next
        ' Each call gets its own file. Today has no time of day, so the HHmmss fff part is always
        ' zeros, and the Stopwatch tick count is what keeps the file names distinct.
        Dim fullLogPath As String = LogDir & "\" & "_" & LogModuleCategory & "_ReqLog_" & Format(Today, "yyyyMMdd HHmmss fff") & " " & Diagnostics.Stopwatch.GetTimestamp & ".txt"

        Dim s As String = String.Empty
        ' Request.Params merges query string, form, cookies and server variables into one list.
        For Each k As String In HttpContext.Current.Request.Params.AllKeys
            s &= vbCrLf & vbTab & k & "=" & HttpContext.Current.Request.Params(k)
        Next

        If Len(LogMsg) > 0 Then
            _LogToTxt("REQUEST LogMsg:" & LogMsg & vbCrLf & "====================" & vbCrLf & s & vbCrLf & "====================", fullLogPath)
        Else
            _LogToTxt("REQUEST" & vbCrLf & "====================" & vbCrLf & s & vbCrLf & "====================", fullLogPath)
        End If

        If LogContent Then
            Dim SR As New System.IO.StreamReader(HttpContext.Current.Request.InputStream)
            ' The stream is rewound before reading so the whole body is logged, and again after,
            ' so code that reads InputStream later still sees it from the start.
            SR.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
            Dim str = SR.ReadToEnd()
            SR.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
            _LogToTxt("CONTENT" & vbCrLf & "====================" & vbCrLf & str & vbCrLf & "====================", fullLogPath)
        End If
    End Sub
    Friend Function EscapeCSVField(ByVal Input As String) As String
        ' Wraps the value in quotes and doubles any inner quote. Example: He said "hi" becomes "He
        ' said ""hi""".
        Return """" & Replace(Input, """", """""") & """"
    End Function
    Private Sub _LogToTxt(ByVal strData As String, ByVal FullPath As String)
        On Error GoTo ErrHand

        Dim objWriter As IO.TextWriter = IO.File.AppendText(FullPath)
        ' Each entry is prefixed with the current date and time and " -> ", and ends with CRLF. On
        ' any file error the line is dropped without raising.
        objWriter.Write(Now & " -> " & strData & vbCrLf)
        objWriter.Close()

ErrHand:
        objWriter = Nothing
    End Sub
    Private Sub _LogToTxtRAW(ByVal strData As String, ByVal FullPath As String)
        On Error GoTo ErrHand

        Dim objWriter As IO.TextWriter = IO.File.AppendText(FullPath)
        objWriter.Write(strData)
        objWriter.Close()

ErrHand:
        objWriter = Nothing
    End Sub
End Module
