' Stand-in for JsonFx's JsonFx.Json.JsonReader (the JsonFx library is not available here): it hands the
' parsing on to Newtonsoft.Json and gives back what the callers' VB late binding reads: an ExpandoObject
' for each JSON object, an Object() for each array (so UBound works), numbers as Integer, Long or Double,
' strings as String (dates are not converted), true/false as Boolean and null as Nothing.
Imports System.Dynamic
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Json

    Public Class JsonReader

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Parses the JSON text. Empty or blank text gives Nothing; text that is not one well-formed JSON value
        ''' throws (Newtonsoft.Json.JsonReaderException).
        ''' </summary>
        Public Function Read(ByVal input As String) As Object
            If input Is Nothing OrElse input.Trim().Length = 0 Then Return Nothing
            Using sr As New StringReader(input)
                Using jr As New JsonTextReader(sr)
                    jr.DateParseHandling = DateParseHandling.None
                    jr.FloatParseHandling = FloatParseHandling.Double
                    Dim token As JToken = JToken.ReadFrom(jr)
                    ' Anything but comments after the value means the text is not one JSON value.
                    While jr.Read()
                        If jr.TokenType <> JsonToken.Comment Then
                            Throw New JsonReaderException("Additional text after the JSON value at position " & jr.LinePosition & ".")
                        End If
                    End While
                    Return ToPlain(token)
                End Using
            End Using
        End Function

        Private Shared Function ToPlain(ByVal token As JToken) As Object
            Select Case token.Type
                Case JTokenType.Object
                    Dim expando As New ExpandoObject()
                    Dim dict As IDictionary(Of String, Object) = expando
                    For Each prop As JProperty In CType(token, JObject).Properties()
                        dict(prop.Name) = ToPlain(prop.Value)
                    Next
                    Return expando
                Case JTokenType.Array
                    Dim arr As JArray = CType(token, JArray)
                    Dim result(arr.Count - 1) As Object
                    For i As Integer = 0 To arr.Count - 1
                        result(i) = ToPlain(arr(i))
                    Next
                    Return result
                Case JTokenType.Integer
                    Dim v As Object = CType(token, JValue).Value
                    If TypeOf v Is Long Then
                        Dim l As Long = CLng(v)
                        If l >= Integer.MinValue AndAlso l <= Integer.MaxValue Then Return CInt(l)
                        Return l
                    End If
                    ' Integers too large for a Long (BigInteger) are given as Double.
                    Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
                Case JTokenType.Float
                    Return Convert.ToDouble(CType(token, JValue).Value, Globalization.CultureInfo.InvariantCulture)
                Case JTokenType.String
                    Return CStr(CType(token, JValue).Value)
                Case JTokenType.Boolean
                    Return CBool(CType(token, JValue).Value)
                Case JTokenType.Null, JTokenType.Undefined
                    Return Nothing
                Case Else
                    Dim jv As JValue = TryCast(token, JValue)
                    If jv IsNot Nothing Then Return jv.Value
                    Return token.ToString()
            End Select
        End Function

    End Class

End Namespace
