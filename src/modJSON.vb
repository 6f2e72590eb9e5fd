Imports System.Dynamic
Imports System.Reflection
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

    ''' <summary>
    ''' A DataTable in its plainest JSON form: an array with one object per row, its column names and values
    ''' (DBNull as null). No table gives an empty array.
    ''' </summary>
    Public Class JSONRetTbl
        Inherits List(Of Dictionary(Of String, Object))

        Public Sub New(ByVal dt As DataTable)
            If dt Is Nothing Then Exit Sub
            For Each row As DataRow In dt.Rows
                Dim r As New Dictionary(Of String, Object)
                For Each col As DataColumn In dt.Columns
                    Dim v As Object = row(col)
                    r(col.ColumnName) = If(TypeOf v Is DBNull, Nothing, v)
                Next
                Add(r)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Reads the request's "data" value (form, else query string) into WebPart: an ExpandoObject per JSON
    ''' object and an Object() per array, as the actions read them late-bound (Data.PID, Data.Details(i).FieldName,
    ''' UBound(Data.Details, 1)). No data gives an empty object. Data that is not a JSON object answers
    ''' ResultCodes.BadInput and returns False, as does RequireLogin when no one is signed in (GeneralError).
    ''' LogData writes the raw data to the log (DebugInfo).
    ''' </summary>
    Public Function PreprocessWebPart(ByVal context As HttpContext, ByRef WebPart As Object, Optional ByVal ReadData As Boolean = True, Optional ByVal RequireLogin As Boolean = False, Optional ByVal LogData As Boolean = False) As Boolean
        WebPart = New ExpandoObject()
        If RequireLogin AndAlso IGWebAppSecure.Main.GetCurrentLoginID() <= 0 Then
            SendJSON(ResultCodes.GeneralError, "Please sign in.")
            Return False
        End If
        If Not ReadData Then Return True

        Dim raw As String = context.Request.Form("data")
        If raw Is Nothing Then raw = context.Request.QueryString("data")
        If LogData Then modSupport.ModuleLog("JSON data for " & context.Request.Params("Action") & ": " & raw, SeverityLvl.DebugInfo)
        If raw Is Nothing OrElse raw.Trim().Length = 0 Then Return True

        Dim parsed As Object
        Try
            parsed = New JsonReader().Read(raw)
        Catch ex As Exception
            modSupport.ModuleLog("modJSON.PreprocessWebPart: data is not JSON (" & ex.Message & "): " & raw, SeverityLvl.InfoOnly)
            SendJSON(ResultCodes.BadInput, "The data sent is not valid JSON.")
            Return False
        End Try
        If Not TypeOf parsed Is ExpandoObject Then
            SendJSON(ResultCodes.BadInput, "The data sent is not a JSON object.")
            Return False
        End If
        WebPart = parsed
        Return True
    End Function

    ''' <summary>
    ''' Whether obj (an ExpandoObject or dictionary from the JSON data, or any object's public property or
    ''' field) has a member called Name, ignoring case as VB late binding does.
    ''' </summary>
    Public Function HasProperty(ByVal obj As Object, ByVal Name As String) As Boolean
        Dim found As Boolean
        LookUp(obj, Name, True, found)
        Return found
    End Function

    ''' <summary>The value of obj's member Name; Nothing when it has none.</summary>
    Public Function GetProperty(ByVal obj As Object, ByVal Name As String, Optional ByVal IgnoreCase As Boolean = True) As Object
        Dim found As Boolean
        Return LookUp(obj, Name, IgnoreCase, found)
    End Function

    Private Function LookUp(ByVal obj As Object, ByVal Name As String, ByVal IgnoreCase As Boolean, ByRef Found As Boolean) As Object
        Found = False
        If obj Is Nothing OrElse String.IsNullOrEmpty(Name) Then Return Nothing
        Dim cmp As StringComparison = If(IgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)

        Dim dict As IDictionary(Of String, Object) = TryCast(obj, IDictionary(Of String, Object))
        If dict IsNot Nothing Then
            Dim v As Object = Nothing
            If dict.TryGetValue(Name, v) Then
                Found = True
                Return v
            End If
            For Each kv As KeyValuePair(Of String, Object) In dict
                If String.Equals(kv.Key, Name, cmp) Then
                    Found = True
                    Return kv.Value
                End If
            Next
            Return Nothing
        End If

        Dim plain As IDictionary = TryCast(obj, IDictionary)
        If plain IsNot Nothing Then
            For Each key As Object In plain.Keys
                If String.Equals(Convert.ToString(key), Name, cmp) Then
                    Found = True
                    Return plain(key)
                End If
            Next
            Return Nothing
        End If

        Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance
        If IgnoreCase Then flags = flags Or BindingFlags.IgnoreCase
        Dim pi As PropertyInfo = obj.GetType().GetProperty(Name, flags)
        If pi IsNot Nothing AndAlso pi.CanRead AndAlso pi.GetIndexParameters().Length = 0 Then
            Found = True
            Return pi.GetValue(obj, Nothing)
        End If
        Dim fi As FieldInfo = obj.GetType().GetField(Name, flags)
        If fi IsNot Nothing Then
            Found = True
            Return fi.GetValue(obj)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Answers {"d":{"RetVal":RetVal,"RetMsg":RetMsg,"RetData":RetData}} as application/json, RetData as a
    ''' JSON string (the envelope JSON.ashx.vb's GetJSONStr builds). What was written before is cleared.
    ''' </summary>
    Public Sub SendJSON(ByVal RetVal As ResultCodes, Optional ByVal RetMsg As String = "", Optional ByVal RetData As String = "")
        WriteEnvelope(RetVal, RetMsg, RetData)
    End Sub

    ''' <summary>As SendJSON, with RetData the object itself as JSON (e.g. {"Tbl":[{...},...]}).</summary>
    Public Sub SendJSON_Dynamic(ByVal RetVal As ResultCodes, Optional ByVal RetMsg As String = "", Optional ByVal RetData As Object = Nothing)
        WriteEnvelope(RetVal, RetMsg, RetData)
    End Sub

    ''' <summary>The JSON text of obj.</summary>
    Public Function GetJSONStr_Raw(ByVal obj As Object) As String
        Return New JsonWriter().Write(obj)
    End Function

    Private Sub WriteEnvelope(ByVal RetVal As ResultCodes, ByVal RetMsg As String, ByVal RetData As Object)
        Dim inner As New Dictionary(Of String, Object)
        inner("RetVal") = CInt(RetVal)
        inner("RetMsg") = If(RetMsg, "")
        inner("RetData") = RetData
        Dim envelope As New Dictionary(Of String, Object)
        envelope("d") = inner
        Dim text As String = New JsonWriter().Write(envelope)

        Dim response As HttpResponse = HttpContext.Current.Response
        response.Clear()
        response.ContentType = "application/json"
        response.ContentEncoding = System.Text.Encoding.UTF8
        response.Write(text)
    End Sub

End Module
