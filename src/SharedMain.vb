' Holds shared settings and helpers for the web pages: a log folder read from app settings, date
' formatting, logging switches per file operation, and subs that close a popup, forward log
' entries and select drop-down values. CloseMe discards the current response, writes only a script
' and ends the request, so nothing written after it reaches the browser.
Imports System.Web.UI.WebControls

Public Module SharedMain

#Region "Global Variables"

    ''' <summary>
    ''' Nothing when the LogPath key is absent from app settings.
    ''' </summary>
    Friend LogDir As String = System.Configuration.ConfigurationManager.AppSettings("LogPath")
    Friend DTFI As Globalization.DateTimeFormatInfo = GetDTFI()
    Friend DateFormat As String = "d MMM yyyy"

#End Region

#Region "Global Options Variables"

    Friend LogDownload As Boolean = True
    Friend LogUpload As Boolean = True
    Friend LogDelete As Boolean = True
    Friend LogMoveOrRename As Boolean = True

#End Region

#Region "Global Subs"

    Friend Sub CloseMe(Optional ByVal Message As String = "", Optional ByVal ParentSubmitData As String = "")
        Dim strJS As String = String.Empty

        System.Web.HttpContext.Current.Response.Clear()

        If Len(ParentSubmitData) > 0 Then
            ' The opener's hRefresh field is set and its first form submitted only if the opener
            ' is still open and has that field; JavaScriptStringEncode keeps the data inside the
            ' single-quoted literal.
            strJS = "if (window.opener && !window.opener.closed) {" &
                        "if (window.opener.document.getElementById('hRefresh') != null) {" &
                        "window.opener.document.getElementById('hRefresh').value='" & System.Web.HttpUtility.JavaScriptStringEncode(ParentSubmitData) & "'; " &
                        "window.opener.document.forms[0].submit();}}"
        End If

        If Len(Message) > 0 Then
            strJS = IIf(Len(strJS) > 0, strJS & vbCrLf, "") & "alert('" & System.Web.HttpUtility.JavaScriptStringEncode(Message) & "');"
        End If

        ' Always appended last, so any refresh and alert run before the window closes.
        strJS = IIf(Len(strJS) > 0, strJS & vbCrLf, "") & "self.close();"

        System.Web.HttpContext.Current.Response.Write("<script type=""text/javascript"">" & strJS & "</script>")

        System.Web.HttpContext.Current.Response.End()
    End Sub

    Friend Sub ModuleLog(ByVal strData As String, Optional ByVal NotifySeverityLevel As SeverityLvl = SeverityLvl.ErrorNotify,
                         Optional ForceLogToTxtFile As Boolean = False, Optional ForceDoNotLogToDB As Boolean = False)
        ' Every entry goes to Log under the fixed tag iFM, with ErrorNotify severity unless given.
        Log("iFM", strData, NotifySeverityLevel, ForceLogToTxtFile, ForceDoNotLogToDB)
    End Sub

    Friend Function GetDTFI() As Globalization.DateTimeFormatInfo
        Dim myDTFI As New Globalization.DateTimeFormatInfo

        myDTFI.DateSeparator = " "
        myDTFI.ShortDatePattern = "d MM yyyy"
        Return myDTFI
    End Function

    Friend Sub AssignDDLValue(ByVal Value As Object, ByRef DDL As DropDownList, Optional ByVal AddIfNotPresent As Boolean = True)
        ' Selecting a value absent from the list raises an argument error, which VB reports as
        ' number 5; only that case inserts the value at the top and selects it, and any other
        ' error is silently dropped.
        On Error GoTo L0
        DDL.SelectedValue = modData.NZStr(Value, "")
        Exit Sub
L0:
        If AddIfNotPresent = True Then
            Select Case Err.Number
                Case 5
                    DDL.Items.Insert(0, modData.NZStr(Value, ""))
                    DDL.SelectedValue = modData.NZStr(Value, "")
            End Select
        End If
    End Sub

#End Region

End Module
