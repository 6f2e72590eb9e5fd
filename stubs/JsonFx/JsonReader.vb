' Stand-in for JsonFx's JsonFx.Json.JsonReader (the JsonFx library is not available here): it hands the parsing on
' to Newtonsoft.Json and gives back what the callers' VB late binding reads: an ExpandoObject for each JSON object,
' an Object() for each array (so UBound works), and the plain value (strings as they are, dates too) for the rest.
Imports System.Dynamic
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Json

    Public Class JsonReader

        ''' <summary>Parses the JSON text; text that is not JSON throws.</summary>
        Public Function Read(input As String) As Object
            Return ToPlain(JsonConvert.DeserializeObject(Of JToken)(input, New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}))
        End Function

        Private Shared Function ToPlain(token As JToken) As Object
            Select Case token.Type
                Case JTokenType.Object
                    Dim o As IDictionary(Of String, Object) = New ExpandoObject()
                    For Each p As JProperty In token.Children(Of JProperty)()
                        o(p.Name) = ToPlain(p.Value)
                    Next
                    Return o
                Case JTokenType.Array
                    Return token.Select(Function(t) ToPlain(t)).ToArray()
                Case Else
                    Return CType(token, JValue).Value
            End Select
        End Function

    End Class

End Namespace
