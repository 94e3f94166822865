' Builds the JSON replies of AJAX handlers and reads their JSON requests, using JsonFx in both
' directions. Replies go through SendJSON or SendJSON_Dynamic. Each wraps a code, a message and a
' payload in an object under a "d" key and writes it to the current HttpContext response. Every
' non-success code becomes a 403 and a request log. DataTables become lists of
' column-name-to-value dictionaries for use as payloads. PreprocessWebPart parses the posted
' "data" field, falling back to the raw body, and caches the result in HttpContext.Items for the
' rest of the request. The property helpers then read and edit parsed objects as IDictionary(Of
' String, Object).
Imports System.Dynamic
Imports JsonFx.Serialization
Imports JsonFx.Json
Imports System.Web
Imports System.Collections.Specialized.NameValueCollection

Module modJSON

    ''' <summary>
    ''' JsonWriter emits the three public fields as RetVal, RetMsg and RetData. RetData is a String
    ''' here, so a payload that is itself JSON text arrives as an escaped string, not as a nested
    ''' object.
    ''' </summary>
    Private Class JSONResult
        Public RetVal As Integer
        Public RetMsg As String
        Public RetData As String
    End Class
    ''' <summary>
    ''' Same shape as JSONResult, but RetData is an ExpandoObject, so its members are serialized as
    ''' a nested JSON object.
    ''' </summary>
    Private Class JSONResult2
        Public RetVal As Integer
        Public RetMsg As String
        Public RetData As ExpandoObject
    End Class

    Friend Class JSONRetTbl
        Public Rows As List(Of Dictionary(Of String, Object))

        ''' <summary>
        ''' Flattens the table at construction time; later changes to DT are not reflected in Rows.
        ''' </summary>
        Public Sub New(ByRef DT As DataTable, Optional ByVal StripInvalidJSONData As Boolean = False)
            If StripInvalidJSONData Then
                Rows = GetDataRows_StripInvalidJSONData(DT)
            Else
                Rows = GetDataRows(DT)
            End If
        End Sub
    End Class
    ''' <summary>
    ''' The second constructor fills only Rows, so PgSize, CurPage and TotRows stay 0 and are still
    ''' serialized.
    ''' </summary>
    Friend Class JSONRetTbl_Paging
        Public PgSize As Integer
        Public CurPage As Integer
        Public TotRows As Integer

        Public Rows As List(Of Dictionary(Of String, Object))

        Public Sub New(ByRef DT As DataTable, ByVal PageSize As Integer, ByVal CurrentPage As Integer, ByVal TotalRows As Integer, Optional ByVal StripInvalidJSONData As Boolean = False)
            If StripInvalidJSONData Then
                Rows = GetDataRows_StripInvalidJSONData(DT)
            Else
                Rows = GetDataRows(DT)
            End If
            PgSize = PageSize
            CurPage = CurrentPage
            TotRows = TotalRows
        End Sub
        Public Sub New(ByRef DT As DataTable, Optional ByVal StripInvalidJSONData As Boolean = False)
            If StripInvalidJSONData Then
                Rows = GetDataRows_StripInvalidJSONData(DT)
            Else
                Rows = GetDataRows(DT)
            End If
        End Sub
    End Class

    Public Enum ResultCodes
        ''' <summary>
        ''' Success is the only negative member; SendJSON treats every value of 0 or more as an
        ''' error.
        ''' </summary>
        Success = -1
        NoAccess = 1
        NoAccess_NoLogin = 2

        Custom = 10000
        ' Error replies; where the code names a number for one, it has that number.
        ServiceSettingsNotFound = 10001
        ''' <summary>
        ''' Several names share a value, for example 10002 is used by three names, so a client sees
        ''' only the number and cannot tell them apart.
        ''' </summary>
        FileDeleteFailed_FileDoesNotExists = 10002
        Error_Permissions = 10002
        Error_Parameters = 10003
        DirectoryRefreshFailed = 10004
        DirectoryRefreshDelayed = 10005
        EditPermissionFailed_DirectoryDoesNotExistInDB = 10001
        EditPermissionFailed_NoPermission = 10002
        EditPermissionFailed_Undefined = 10003
        EditPermissionFailed_ErrorWithUnderlyingOS = 10004
        DirectoryNotFound = 10098
        Err_GeneralError = 10099
    End Enum

    ''' <summary>
    ''' Builds the reply text first, then sets status and headers, then writes. With
    ''' ClearContentAndEnd, anything already buffered is discarded before and the request ends
    ''' after, so the JSON is the whole body.
    ''' </summary>
    Friend Sub SendJSON(ByVal RetVal As ResultCodes, ByVal RetMsg As String, Optional ByVal RetData As String = "", Optional ByVal ClearContentAndEnd As Boolean = False, Optional ByVal LogJSONErr As Boolean = True)
        If ClearContentAndEnd Then HttpContext.Current.Response.ClearContent()

        Dim s As String = GetJSONStr(RetVal, RetMsg, RetData)
        If RetVal >= 0 Then
            ' A non-success code such as NoAccess (1) gives HTTP 403 with a status text like
            ' "1:JSON AJAX Error". TrySkipIisCustomErrors keeps IIS from replacing the JSON body
            ' with its own error page.
            HttpContext.Current.Response.StatusCode = 403
            HttpContext.Current.Response.StatusDescription = RetVal & ":JSON AJAX Error"
            HttpContext.Current.Response.TrySkipIisCustomErrors = True
            ' A missing login is expected often enough that it is not written to the request log.
            If LogJSONErr AndAlso RetVal <> ResultCodes.NoAccess_NoLogin Then
                Call LogRequestParamAllKeys("JSONError", s, True)
            End If
        End If

        HttpContext.Current.Response.ContentType = "application/json"
        HttpContext.Current.Response.AppendHeader("charset", "UTF-8")
        HttpContext.Current.Response.Write(s)
        If ClearContentAndEnd Then HttpContext.Current.Response.End()
    End Sub
    ''' <summary>
    ''' Example: RetVal -1, RetMsg "OK", RetData "" produce
    ''' {"d":{"RetVal":-1,"RetMsg":"OK","RetData":""}}.
    ''' </summary>
    Private Function GetJSONStr(ByVal RetVal As Integer, ByVal RetMsg As String, ByVal RetData As String) As String
        Dim x As New JsonWriter
        Dim JSONRes As New JSONResult
        JSONRes.RetVal = RetVal
        JSONRes.RetMsg = RetMsg
        JSONRes.RetData = RetData
        Return "{""d"":" & x.Write(JSONRes) & "}"
    End Function
    ''' <summary>
    ''' Differs from SendJSON only in the payload. An Object argument binds to the Object overload
    ''' of GetJSONStr, which serializes RetData as a nested object.
    ''' </summary>
    Friend Sub SendJSON_Dynamic(ByVal RetVal As ResultCodes, ByVal RetMsg As String, ByRef RetData As Object, Optional ByVal ClearContentAndEnd As Boolean = False, Optional ByVal LogJSONErr As Boolean = True)
        If ClearContentAndEnd Then HttpContext.Current.Response.ClearContent()

        Dim s As String = GetJSONStr(RetVal, RetMsg, RetData)
        If RetVal >= 0 Then
            HttpContext.Current.Response.StatusCode = 403
            HttpContext.Current.Response.StatusDescription = RetVal & ":JSON AJAX Error"
            HttpContext.Current.Response.TrySkipIisCustomErrors = True
            If LogJSONErr AndAlso RetVal <> ResultCodes.NoAccess_NoLogin Then
                Call LogRequestParamAllKeys("JSONError", s, True)
            End If
        End If

        HttpContext.Current.Response.ContentType = "application/json"
        HttpContext.Current.Response.AppendHeader("charset", "UTF-8")
        HttpContext.Current.Response.Write(s)
        If ClearContentAndEnd Then HttpContext.Current.Response.End()
    End Sub
    Private Function GetJSONStr(ByVal RetVal As Integer, ByVal RetMsg As String, ByRef RetData As Object) As String
        Dim x As New JsonWriter
        Dim JSONRes As New JSONResult2
        JSONRes.RetVal = RetVal
        JSONRes.RetMsg = RetMsg
        JSONRes.RetData = RetData
        Return "{""d"":" & x.Write(JSONRes) & "}"
    End Function

    ''' <summary>
    ''' Tests whether JsonWriter can serialize the value by serializing it and discarding the text.
    ''' Any exception during serialization gives False.
    ''' </summary>
    Friend Function IsValidJSONStr(ByVal Obj As Object) As Boolean
        On Error GoTo NotJSON
        Dim x As New JsonWriter
        x.Write(Obj)
        Return True

NotJSON:
        Return False
    End Function
    Friend Function GetJSONStr_Raw(ByVal Obj As Object) As String
        Dim x As New JsonWriter
        Return x.Write(Obj)
    End Function
    ''' <summary>
    ''' Each row becomes a dictionary keyed by column name, in column order, with the cell value
    ''' left as stored (DBNull included). Example: columns Id and Name with two rows give a list of
    ''' two dictionaries, each with keys Id and Name. A Nothing table gives an empty list.
    ''' </summary>
    Friend Function GetDataRows(ByRef DT As DataTable) As List(Of Dictionary(Of String, Object))
        Dim ret As New List(Of Dictionary(Of String, Object))
        If DT Is Nothing Then Return ret
        For Each drw As DataRow In DT.Rows
            Dim d As New Dictionary(Of String, Object)
            For Each dcol As DataColumn In DT.Columns
                d.Add(dcol.ColumnName, drw.Item(dcol))
            Next
            ret.Add(d)
        Next
        Return ret
    End Function
    Friend Function GetDataRows_StripInvalidJSONData(ByRef DT As DataTable) As List(Of Dictionary(Of String, Object))
        Dim ret As New List(Of Dictionary(Of String, Object))
        If DT Is Nothing Then Return ret
        For Each drw As DataRow In DT.Rows
            Dim d As New Dictionary(Of String, Object)
            For Each dcol As DataColumn In DT.Columns
                ' Each cell is serialized once here as a test. A failing cell is replaced by a
                ' readable message naming the column, so one bad value does not stop the whole
                ' reply.
                If IsValidJSONStr(drw.Item(dcol)) Then
                    d.Add(dcol.ColumnName, drw.Item(dcol))
                Else
                    d.Add(dcol.ColumnName, "- Err. retrieving JSON data for field " & dcol.ColumnName & ", please check with support -")
                End If
            Next
            ret.Add(d)
        Next
        Return ret
    End Function

    ''' <summary>
    ''' The cast fails for anything that is not a string-keyed dictionary; On Error Resume Next
    ''' turns that into no change.
    ''' </summary>
    Friend Sub RemoveProperty(ByRef XO As Object, ByVal RemovePropertyName As String)
        On Error Resume Next
        If DirectCast(XO, IDictionary(Of String, Object)).ContainsKey(RemovePropertyName) Then DirectCast(XO, IDictionary(Of String, Object)).Remove(RemovePropertyName)
    End Sub
    Friend Function HasProperty(ByRef XO As Object, ByVal PropertyName As String) As Boolean
        On Error GoTo NotHaveProperty
        ' A missing key falls through to the label, so both a missing key and a failed cast return
        ' False.
        If DirectCast(XO, IDictionary(Of String, Object)).ContainsKey(PropertyName) Then Return True
NotHaveProperty:
        Return False
    End Function
    Friend Function GetProperty(ByRef XO As Object, ByVal PropertyName As String, ByRef PropertyVal As String, Optional ByVal LogErr As Boolean = True) As Boolean
        On Error GoTo NotHaveProperty
        ' The value is converted to String on assignment. On a missing key, a failed cast or a
        ' failed conversion, PropertyVal keeps whatever the caller passed in.
        PropertyVal = DirectCast(XO, IDictionary(Of String, Object))(PropertyName)
        Return True

NotHaveProperty:
        If LogErr Then Call ModuleLog("GetProperty (1) Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, True, False)
        Return False
    End Function
    Friend Function GetProperty(ByRef XO As Object, ByVal PropertyName As String, Optional ByVal LogErr As Boolean = True) As String
        On Error GoTo NotHaveProperty
        ' Same lookup as the overload above, but failure is reported by returning an empty string.
        ' A stored empty string cannot be told apart from a missing key.
        Return DirectCast(XO, IDictionary(Of String, Object))(PropertyName)

NotHaveProperty:
        If LogErr Then Call ModuleLog("GetProperty (2) Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, True, False)
        Return ""
    End Function

    ''' <summary>
    ''' Reads the whole raw body as UTF-8 and parses it as a query string, which URL-decodes each value.
    ''' Any failure gives an empty collection.
    ''' </summary>
    Friend Function GetPOSTParams_IECrossDomain_BugFix(ByVal Req As HttpRequest) As System.Collections.Specialized.NameValueCollection
        ' Workaround bug for when using a XDomainRequest in IE8/9 with JsonDotNet object, the posted params are actually magically/incorrectly changed into the inputstream instead of staying in the params form collection
        On Error GoTo NoAccess

        Dim dataLength As Integer = Req.InputStream.Length
        ' For an empty body, dataLength is 0, so the array is declared with upper bound -1, holds
        ' no bytes and parses to an empty collection.
        Dim data(dataLength - 1) As Byte
        Req.InputStream.Read(data, 0, dataLength)
        Dim strRequest As String = System.Text.Encoding.UTF8.GetString(data)
        Return System.Web.HttpUtility.ParseQueryString(strRequest)

NoAccess:
        Return New System.Collections.Specialized.NameValueCollection
    End Function

    ''' <summary>
    ''' Data is both output and cache. The first call of a request parses the body and stores it in
    ''' context.Items, and later calls return the stored object without reading the request again.
    ''' </summary>
    Friend Function PreprocessWebPart(ByRef context As HttpContext, ByRef Data As Object, Optional ByVal WebPartOnly As Boolean = True) As Boolean
        ' returns true if should continue, no need for caller to end... (if returns false, WebPart ended, else true continue process request)
        Data = context.Items("WebPartData")
        If Data IsNot Nothing Then Return True

        ' When WebPartOnly is set and no WebPartID was placed in context.Items, a NoAccess reply
        ' is written. The response is not ended here, so the caller must stop on False.
        If WebPartOnly AndAlso Len(NZStr(context.Items("WebPartID"), "")) <= 0 Then
            Call SendJSON(ResultCodes.NoAccess, "AJAX Error", "", False, True)
            Data = Nothing
            Return False
        End If

        Dim jsonReader As New JsonFx.Json.JsonReader
        If context.Request.Form("data") Is Nothing Then
            Dim JsonStr As String = Nothing
            Try
                JsonStr = GetPOSTParams_IECrossDomain_BugFix(context.Request).Item("data")
            Catch ex As Exception
            End Try
            ' A missing or empty "data" value is parsed as "{}", so the caller gets an empty
            ' object instead of Nothing.
            If Len(JsonStr) = 0 Then JsonStr = "{}"
            Try
                Data = jsonReader.Read(JsonStr)
            Catch ex As Exception
                Call ModuleLog("modJSON.PreprocessWebPart GetPOSTParams_IECrossDomain_BugFix Err: " & ex.Message, modLogging.SeverityLvl.ErrorNotify, False, False)
            End Try
        Else
            Try
                Data = jsonReader.Read(context.Request.Form("data"))
            Catch ex As Exception
                Call ModuleLog("modJSON.PreprocessWebPart Err: " & ex.Message, modLogging.SeverityLvl.ErrorNotify, False, False)
            End Try
        End If

        context.Items("WebPartData") = Data
        Return True
    End Function

    ''' <summary>
    ''' Returns the posted "data" text unparsed, from the form or else from the raw body. It returns
    ''' "" when no WebPartID is set in context.Items or when reading fails.
    ''' </summary>
    Friend Function GetWebPartReqData(ByRef context As HttpContext) As String
        Dim ret As String = ""
        If Len(NZStr(context.Items("WebPartID"), "")) <= 0 Then Return ""

        If context.Request.Form("data") Is Nothing Then
            Try
                ret = GetPOSTParams_IECrossDomain_BugFix(context.Request).Item("data")
            Catch ex As Exception
                Call ModuleLog("modJSON.GetWebPartReqData GetPOSTParams_IECrossDomain_BugFix Err: " & ex.Message, modLogging.SeverityLvl.ErrorNotify, False, False)
                Return ""
            End Try
        Else
            Try
                ret = context.Request.Form("data")
            Catch ex As Exception
                Call ModuleLog("modJSON.GetWebPartReqData Err: " & ex.Message, modLogging.SeverityLvl.ErrorNotify, False, False)
                Return ""
            End Try
        End If
        Return ret
    End Function

End Module
