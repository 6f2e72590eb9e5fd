' Stand-in for JsonFx's JsonFx.Json.JsonWriter (the JsonFx library is not available here): Write hands the value
' on to Newtonsoft.Json and returns its JSON text (ExpandoObjects and dictionaries give their keys, DataTables an
' array of row objects).
Imports Newtonsoft.Json

Namespace Json

    Public Class JsonWriter

        Public Function Write(value As Object) As String
            Return JsonConvert.SerializeObject(value)
        End Function

    End Class

End Namespace
