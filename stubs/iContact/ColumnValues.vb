' Stand-in for the host application's iContact library: collects the columns an insert or update writes.
' An argument passed as Nothing is skipped (its column is left alone); columns the table lacks are skipped too.

Friend Class ColumnValues
    Private ReadOnly Table As String
    Private ReadOnly Cols As HashSet(Of String)
    Friend ReadOnly Names As New List(Of String)
    Friend ReadOnly Values As New List(Of Object)

    Friend Sub New(TableName As String)
        Table = TableName
        Cols = TableColumns(TableName)
    End Sub

    Friend ReadOnly Property Count As Integer
        Get
            Return Names.Count
        End Get
    End Property

    Friend Function Has(Column As String) As Boolean
        Return Cols.Contains(Column)
    End Function

    ''' <summary>Sets the column to Value as given (Nothing: NULL), whatever it is.</summary>
    Friend Sub SetValue(Column As String, Value As Object)
        If Not Cols.Contains(Column) Then Exit Sub
        Dim i As Integer = Names.FindIndex(Function(n) String.Equals(n, Column, StringComparison.OrdinalIgnoreCase))
        If i >= 0 Then
            Values(i) = Value
        Else
            Names.Add(Column)
            Values.Add(Value)
        End If
    End Sub

    ''' <summary>Text column: Nothing leaves it alone, anything else is stored as text.</summary>
    Friend Sub Text(Column As String, Value As Object)
        If Value Is Nothing OrElse Value Is DBNull.Value Then Exit Sub
        SetValue(Column, Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>Text column where an empty text is stored as NULL (Organisation and the like).</summary>
    Friend Sub TextOrNull(Column As String, Value As Object)
        If Value Is Nothing OrElse Value Is DBNull.Value Then Exit Sub
        Dim s As String = Trim(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
        SetValue(Column, If(s.Length = 0, Nothing, s))
    End Sub

    ''' <summary>Whole-number column: Nothing leaves it alone, empty or non-numeric text is stored as NULL.</summary>
    Friend Sub Number(Column As String, Value As Object)
        If Value Is Nothing OrElse Value Is DBNull.Value Then Exit Sub
        Dim s As String = Trim(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))
        Dim n As Integer
        If Integer.TryParse(s, n) Then
            SetValue(Column, n)
        Else
            SetValue(Column, Nothing)
        End If
    End Sub

    ''' <summary>Stamps the audit columns the table has (CreatedBy/CreatedDate or ModifiedBy/ModifiedDate).</summary>
    Friend Sub Stamp(Created As Boolean)
        Dim LoginID As Object = IGWebAppSecure.Main.GetCurrentLoginID()
        If CInt(LoginID) <= 0 Then LoginID = Nothing
        If Created Then
            SetValue("CreatedBy", LoginID)
            SetValue("CreatedDate", DateTime.Now)
        End If
        SetValue("ModifiedBy", LoginID)
        SetValue("ModifiedDate", DateTime.Now)
    End Sub

    Private Function Params(Optional KeyValue As Object = Nothing) As Object()
        Dim p As New List(Of Object)
        For i As Integer = 0 To Names.Count - 1
            p.Add("@p" & i)
            p.Add(Values(i))
        Next
        p.Add("@Key")
        p.Add(KeyValue)
        Return p.ToArray()
    End Function

    ''' <summary>Updates the row whose KeyColumn is KeyValue; returns the rows changed.</summary>
    Friend Function Update(KeyColumn As String, KeyValue As Object) As Integer
        If Names.Count = 0 Then Return 0
        Dim sets As New List(Of String)
        For i As Integer = 0 To Names.Count - 1
            sets.Add(Names(i) & " = @p" & i)
        Next
        Return NonQuery("UPDATE " & Table & " SET " & String.Join(", ", sets) & " WHERE " & KeyColumn & " = @Key", Params(KeyValue))
    End Function

    ''' <summary>Inserts a row and returns its identity (SCOPE_IDENTITY()).</summary>
    Friend Function Insert() As Integer
        Dim ps As New List(Of String)
        For i As Integer = 0 To Names.Count - 1
            ps.Add("@p" & i)
        Next
        Return ToInt(Scalar("INSERT INTO " & Table & " (" & String.Join(", ", Names) & ") VALUES (" & String.Join(", ", ps) & "); SELECT SCOPE_IDENTITY();", Params()))
    End Function
End Class
