Imports System.Dynamic
Imports JsonFx.Json

''' <summary>
''' The JSON side of the plug-in's handlers: reading the request's "data" value, the answer envelope
''' {"d":{"RetVal":..,"RetMsg":..,"RetData":..}} and helpers for the late-bound objects the actions read.
''' </summary>
Public Module modJSON

    ''' <summary>RetVal of every answer.</summary>
    Public Enum ResultCodes
        Success = 0
        GeneralError = 1
        SQLGeneralError = 2
        BadInput = 3
        RelationshipTblError = 4
        RelationshipTblError_Exist = 5
        RelationshipTblError_Self = 6
    End Enum

    ''' <summary>A DataTable in its plainest JSON form: an array with one object per row, its column names and values.</summary>
    Public Class JSONRetTbl
        Inherits DataTable

        Public Sub New(dt As DataTable)
            Merge(dt)
        End Sub
    End Class

    ''' <summary>
    ''' Reads the request's "data" value into Data: an ExpandoObject per JSON object and an Object() per array, as the
    ''' actions read them late-bound (Data.PID, Data.Details(i).FieldName, UBound(Data.Details, 1)); no data gives an
    ''' empty object. Data that is not JSON answers ResultCodes.BadInput and returns False.
    ''' </summary>
    Public Function PreprocessWebPart(context As HttpContext, ByRef Data As Object, ReadData As Boolean, RequireLogin As Boolean, LogData As Boolean) As Boolean
        Dim raw As String = context.Request("data")
        Try
            Data = If(String.IsNullOrWhiteSpace(raw), New ExpandoObject(), New JsonReader().Read(raw))
            Return True
        Catch
            SendJSON(ResultCodes.BadInput, "The data sent is not valid JSON.")
            Return False
        End Try
    End Function

    ''' <summary>Whether the JSON object has a member called Name, ignoring case as VB late binding does.</summary>
    Public Function HasProperty(obj As Object, Name As String) As Boolean
        Return Key(obj, Name) IsNot Nothing
    End Function

    ''' <summary>The value of the JSON object's member Name (ignoring case); Nothing when it has none.</summary>
    Public Function GetProperty(obj As Object, Name As String, IgnoreCase As Boolean) As Object
        Dim k As String = Key(obj, Name)
        Return If(k Is Nothing, Nothing, CType(obj, IDictionary(Of String, Object))(k))
    End Function

    Private Function Key(obj As Object, Name As String) As String
        Return CType(obj, IDictionary(Of String, Object)).Keys.FirstOrDefault(Function(k) String.Equals(k, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Answers {"d":{"RetVal":RetVal,"RetMsg":RetMsg,"RetData":RetData}} as application/json (the envelope JSON.ashx.vb's
    ''' GetJSONStr builds), replacing what was written before.
    ''' </summary>
    Public Sub SendJSON(RetVal As ResultCodes, Optional RetMsg As String = "", Optional RetData As Object = "")
        Dim Response As HttpResponse = HttpContext.Current.Response
        Response.Clear()
        Response.ContentType = "application/json"
        Response.Write(GetJSONStr_Raw(New With {.d = New With {.RetVal = CInt(RetVal), .RetMsg = If(RetMsg, ""), .RetData = RetData}}))
    End Sub

    ''' <summary>As SendJSON, with RetData an object given as itself in JSON (e.g. {"Tbl":[{...},...]}).</summary>
    Public Sub SendJSON_Dynamic(RetVal As ResultCodes, Optional RetMsg As String = "", Optional RetData As Object = Nothing)
        SendJSON(RetVal, RetMsg, RetData)
    End Sub

    ''' <summary>The JSON text of obj.</summary>
    Public Function GetJSONStr_Raw(obj As Object) As String
        Return New JsonWriter().Write(obj)
    End Function

End Module
