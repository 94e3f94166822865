' Stand-in for the JsonFx.Json library: reads JSON into ExpandoObject / arrays and writes objects
' as JSON, handing the work on to Newtonsoft.Json.
Imports System.Dynamic
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace JsonFx.Json

    Public Class JsonReader
        ''' <summary>A JSON object becomes an ExpandoObject, an array an array of its common element type.</summary>
        Public Function Read(ByVal json As String) As Object
            Return Convert(JToken.Parse(json))
        End Function

        Private Shared Function Convert(ByVal token As JToken) As Object
            Select Case token.Type
                Case JTokenType.Object
                    Dim obj As IDictionary(Of String, Object) = New ExpandoObject()
                    For Each p As JProperty In CType(token, JObject).Properties()
                        obj(p.Name) = Convert(p.Value)
                    Next
                    Return obj
                Case JTokenType.Array
                    Dim items As List(Of Object) = CType(token, JArray).Select(Function(t) Convert(t)).ToList()
                    Dim types = items.Where(Function(i) i IsNot Nothing).Select(Function(i) i.GetType()).Distinct().ToList()
                    Dim arr As Array = Array.CreateInstance(If(types.Count = 1, types(0), GetType(Object)), items.Count)
                    For i As Integer = 0 To items.Count - 1
                        arr.SetValue(items(i), i)
                    Next
                    Return arr
                Case JTokenType.Integer
                    Dim v As Object = CType(token, JValue).Value
                    If TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
                    Return v
                Case JTokenType.Null, JTokenType.Undefined
                    Return Nothing
                Case Else
                    Return CType(token, JValue).Value
            End Select
        End Function
    End Class

    Public Class JsonWriter
        Public Function Write(ByVal value As Object) As String
            Return JsonConvert.SerializeObject(value, New DBNullConverter())
        End Function

        Private Class DBNullConverter
            Inherits JsonConverter
            Public Overrides Function CanConvert(objectType As Type) As Boolean
                Return objectType Is GetType(DBNull)
            End Function
            Public Overrides Sub WriteJson(writer As Newtonsoft.Json.JsonWriter, value As Object, serializer As JsonSerializer)
                writer.WriteNull()
            End Sub
            Public Overrides Function ReadJson(reader As Newtonsoft.Json.JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
                Return DBNull.Value
            End Function
        End Class
    End Class

End Namespace

Namespace JsonFx.Serialization
    ' Imported by modJSON; the site uses nothing from it.
    Friend Class Placeholder
    End Class
End Namespace
