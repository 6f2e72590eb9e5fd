' Stand-in for JsonFx's JsonFx.Json.JsonWriter (the JsonFx library is not available here): Write hands the
' value on to Newtonsoft.Json and returns its JSON text. Objects give their public fields and properties,
' ExpandoObjects and dictionaries their keys, DataTables an array of row objects, arrays and lists arrays.
Imports Newtonsoft.Json

Namespace Json

    Public Class JsonWriter

        Private Shared ReadOnly Settings As New JsonSerializerSettings() With {
            .ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
            .DateFormatString = "yyyy-MM-ddTHH:mm:ss"
        }

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The JSON text of value (DBNull and Nothing give null).
        ''' </summary>
        Public Function Write(ByVal value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return "null"
            Return JsonConvert.SerializeObject(value, Formatting.None, Settings)
        End Function

    End Class

End Namespace
