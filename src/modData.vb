Imports System.Configuration
Imports System.Data.Common
Imports System.Globalization

''' <summary>
''' Data access and form helpers. Connections come from the web.config connection string "VelsaVel"
''' through DbProviderFactories, by its providerName, so only System.Data.Common types are used.
''' </summary>
Public Module modData

    ''' <summary>Literal kinds for SQLQuotes: '...' (the default), N'...', or a plain number.</summary>
    Public Enum DBType
        DBString = 0
        DBStringN
        DBNumeric
    End Enum

#Region "Values"

    ''' <summary>Nothing and DBNull give Default; anything else its text.</summary>
    Public Function NZStr(Value As Object, Optional [Default] As String = "") As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return [Default]
        Return CStr(Value)
    End Function

    ''' <summary>Nothing, DBNull and what is not a number (or too large) give Default.</summary>
    Public Function NZInt(Value As Object, Optional [Default] As Integer = 0) As Integer
        If Not IsNumeric(Value) Then Return [Default]
        Try
            Return CInt(Value)
        Catch
            Return [Default]
        End Try
    End Function

    ''' <summary>Numbers are True when not zero (so COUNT results read as booleans); text reads True/False, Y/N, Yes/No and numbers; anything else gives Default.</summary>
    Public Function NZBool(Value As Object, Optional [Default] As Boolean = False) As Boolean
        If IsNumeric(Value) Then Return CDbl(Value) <> 0
        Select Case UCase(Trim(NZStr(Value)))
            Case "TRUE", "Y", "YES" : Return True
            Case "FALSE", "N", "NO" : Return False
        End Select
        Return [Default]
    End Function

    ''' <summary>A T-SQL literal: '...' and N'...' with quotes doubled, or the number (NULL when Value is not one). DBNull gives NULL.</summary>
    Public Function SQLQuotes(Value As Object, Optional ValueType As DBType = DBType.DBString) As String
        If IsDBNull(Value) OrElse ValueType = DBType.DBNumeric AndAlso Not IsNumeric(Value) Then Return "NULL"
        If ValueType = DBType.DBNumeric Then Return CDec(Value).ToString(CultureInfo.InvariantCulture)
        Return If(ValueType = DBType.DBStringN, "N'", "'") & Replace(NZStr(Value), "'", "''") & "'"
    End Function

#End Region

#Region "Execution"

    ''' <summary>The web.config connection string "VelsaVel".</summary>
    Public ReadOnly Property ConnStr As String
        Get
            Return ConfigurationManager.ConnectionStrings("VelsaVel").ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Runs Work on a command for SQL on ConnectionString (the providerName is that of the web.config entry holding it,
    ''' else "SqlServer"). A failure is logged, its message put into ErrMsg, and Nothing (0) returned.
    ''' </summary>
    Private Function Run(Of T)(ConnectionString As String, SQL As String, TimeOut As Integer, ByRef ErrMsg As String, Work As Func(Of DbCommand, T)) As T
        Try
            Dim Provider As String = "SqlServer"
            For Each cs As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
                If cs.ConnectionString = ConnectionString AndAlso cs.ProviderName <> "" Then Provider = cs.ProviderName : Exit For
            Next
            Using conn As DbConnection = DbProviderFactories.GetFactory(Provider).CreateConnection(), cmd As DbCommand = conn.CreateCommand()
                conn.ConnectionString = ConnectionString
                conn.Open()
                cmd.CommandText = SQL
                cmd.CommandTimeout = TimeOut
                Return Work(cmd)
            End Using
        Catch ex As Exception
            ErrMsg = ex.Message
            ModuleLog("VelsaVel.modData Err: " & ex.Message & " SQL: " & SQL, SeverityLvl.ErrorNotify)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs SQL and adds the rows of its first result set to dt (its columns too, where dt lacks them); a new table
    ''' when dt is Nothing (empty on failure). Returns the number of rows added.
    ''' </summary>
    Public Function ExecSQLDR(SQL As String, ByRef dt As DataTable, Optional TimeOut As Integer = 240, Optional ThrowOnError As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        Dim Result As New DataTable
        Run(ConnStr, SQL, TimeOut, ErrMsg, Function(cmd)
                                               Using rdr As DbDataReader = cmd.ExecuteReader()
                                                   ' Statements without a result set (SET, UPDATE ...) before the first SELECT are passed over.
                                                   Do While rdr.FieldCount = 0 AndAlso rdr.NextResult()
                                                   Loop
                                                   Result = ReadTable(rdr)
                                               End Using
                                               Return 0
                                           End Function)
        If dt Is Nothing Then dt = Result Else dt.Merge(Result, False, MissingSchemaAction.Add)
        Return Result.Rows.Count
    End Function

    ''' <summary>
    ''' The reader's current result set as a table. Columns take the provider's field types; if a value does not fit
    ''' its column's type, every column is read as Object instead. Repeated names get a number (PersonID, PersonID1).
    ''' </summary>
    Private Function ReadTable(rdr As DbDataReader) As DataTable
        Dim Rows As New List(Of Object())
        Do While rdr.Read()
            Dim Values(rdr.FieldCount - 1) As Object
            rdr.GetValues(Values)
            Rows.Add(Values)
        Loop
        Try
            Return BuildTable(rdr, Rows, True)
        Catch
            Return BuildTable(rdr, Rows, False)
        End Try
    End Function

    Private Function BuildTable(rdr As DbDataReader, Rows As List(Of Object()), Typed As Boolean) As DataTable
        Dim dt As New DataTable
        For i As Integer = 0 To rdr.FieldCount - 1
            Dim Name As String = rdr.GetName(i), n As Integer = 0
            Do While Name <> "" AndAlso dt.Columns.Contains(Name & If(n = 0, "", CStr(n)))
                n += 1
            Loop
            dt.Columns.Add(Name & If(n = 0, "", CStr(n)), If(Typed, rdr.GetFieldType(i), GetType(Object)))
        Next
        For Each Values As Object() In Rows
            dt.LoadDataRow(Values, True)
        Next
        Return dt
    End Function

    ''' <summary>The first column of the first row of the first result set; Nothing when there is none or on failure.</summary>
    Public Function ExecSQLScalar(SQL As String, Optional TimeOut As Integer = 240, Optional ThrowOnError As Boolean = False, Optional ByRef ErrMsg As String = "") As Object
        Return Run(ConnStr, SQL, TimeOut, ErrMsg, Function(cmd) cmd.ExecuteScalar())
    End Function

    ''' <summary>ExecSQLScalar on the given connection string.</summary>
    Public Function ExecSQLScalarCustom(SQL As String, ConnectionString As String) As Object
        Return Run(ConnectionString, SQL, 240, "", Function(cmd) cmd.ExecuteScalar())
    End Function

    ''' <summary>Runs SQL and returns the number of rows it changed; 0 on failure.</summary>
    Public Function ExecSQLNonQuery(SQL As String, Optional TimeOut As Integer = 240, Optional ThrowOnError As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        Return Run(ConnStr, SQL, TimeOut, ErrMsg, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    ''' <summary>The value of "SELECT Expression FROM Table WhereClause" plus 1, NULL (or no row) counting as 0.</summary>
    Public Function GetNextNo(Expression As String, Table As String, WhereClause As String, Optional TimeOut As Integer = 240) As Integer
        Return NZInt(ExecSQLScalar("SELECT " & Expression & " FROM " & Table & " " & WhereClause, TimeOut), 0) + 1
    End Function

#End Region

#Region "Form helpers"

    ''' <summary>
    ''' Selects the item whose value, else text, equals Value (ignoring case). When none does and AddIfMissing is set,
    ''' Value is added as an item at AddIndex (at the end when -1) and selected.
    ''' </summary>
    Public Sub AssignDDL(Value As Object, DDL As ListControl, Optional AddIfMissing As Boolean = False, Optional AddText As String = "", Optional AddIndex As Integer = -1, Optional IgnoreCase As Boolean = True)
        Dim s As String = NZStr(Value)
        Dim Found As ListItem = DDL.Items.Cast(Of ListItem).FirstOrDefault(Function(li) String.Equals(li.Value, s, StringComparison.OrdinalIgnoreCase))
        If Found Is Nothing Then Found = DDL.Items.Cast(Of ListItem).FirstOrDefault(Function(li) String.Equals(li.Text, s, StringComparison.OrdinalIgnoreCase))
        If Found Is Nothing AndAlso AddIfMissing Then
            Found = New ListItem(s)
            If AddIndex >= 0 Then DDL.Items.Insert(AddIndex, Found) Else DDL.Items.Add(Found)
        End If
        DDL.ClearSelection()
        If Found IsNot Nothing Then Found.Selected = True
    End Sub

    ''' <summary>Every control in the tree below Parent (not Parent itself), depth first.</summary>
    Private Iterator Function AllControls(Parent As ControlCollection) As IEnumerable(Of Control)
        For Each c As Control In Parent
            Yield c
            If c.HasControls() Then
                For Each cc As Control In AllControls(c.Controls)
                    Yield cc
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' Replaces List's items with tblCtcLookup's rows of category Cat (value LookupKey, text Description, in DispOrder),
    ''' a drop-down list getting an empty first item. Leaves List as it is when the category has no rows.
    ''' </summary>
    Private Sub FillFromLookup(List As ListControl, Cat As String)
        Dim dt As DataTable = Nothing
        If ExecSQLDR("SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat=" & SQLQuotes(Cat, DBType.DBStringN) & " ORDER BY DispOrder, Description", dt) = 0 Then Exit Sub
        List.Items.Clear()
        If TypeOf List Is DropDownList Then List.Items.Add("")
        For Each dr As DataRow In dt.Rows
            Dim Key As String = NZStr(dr("LookupKey"))
            List.Items.Add(New ListItem(NZStr(dr("Description"), Key), Key))
        Next
    End Sub

    ''' <summary>Fills each list control in the tree from tblCtcLookup, its ID being the LookupCat.</summary>
    Public Sub PG_PopulateListItems(Controls As ControlCollection)
        For Each c As ListControl In AllControls(Controls).OfType(Of ListControl)()
            FillFromLookup(c, c.ID)
        Next
    End Sub

    ''' <summary>Fills List from tblCtcLookup, the LookupCat being its ID less a lower-case type prefix (rblTitle: Title).</summary>
    Public Sub PG_TryPopulateList(List As ListControl)
        FillFromLookup(List, Text.RegularExpressions.Regex.Replace(List.ID, "^[a-z]+", ""))
    End Sub

    ''' <summary>The input controls in the tree (text boxes, list controls, date pickers) whose ID is a column of dt other than Except, with that column.</summary>
    Private Iterator Function BoundControls(Controls As ControlCollection, dt As DataTable, Optional Except As String = "") As IEnumerable(Of KeyValuePair(Of Control, DataColumn))
        For Each c As Control In AllControls(Controls)
            If (TypeOf c Is TextBox OrElse TypeOf c Is ListControl OrElse TypeOf c Is Telerik.Web.UI.RadDatePicker) AndAlso
               dt.Columns.Contains(NZStr(c.ID)) AndAlso Not String.Equals(c.ID, Except, StringComparison.OrdinalIgnoreCase) Then
                Yield New KeyValuePair(Of Control, DataColumn)(c, dt.Columns(c.ID))
            End If
        Next
    End Function

    ''' <summary>
    ''' Selects "SELECT * FROM Table WHERE WhereClause" and, when there is a row, sets every bound input control (see
    ''' BoundControls) from it; a list control's value is also kept (attribute DBValue) for PG_TryAssignListItems.
    ''' Returns the table.
    ''' </summary>
    Public Function PG_GetSelectDataTable(Controls As ControlCollection, Optional Prefix As String = "", Optional Table As String = "", Optional WhereClause As String = "", Optional ExcludeColumns As String = "") As DataTable
        Dim dt As DataTable = Nothing
        If ExecSQLDR("SELECT * FROM " & Table & " WHERE " & WhereClause, dt) = 0 Then Return dt
        For Each kv As KeyValuePair(Of Control, DataColumn) In BoundControls(Controls, dt)
            Dim v As Object = dt.Rows(0)(kv.Value), c As Object = kv.Key
            If TypeOf c Is Telerik.Web.UI.RadDatePicker Then
                c.SelectedDate = If(IsDBNull(v), Nothing, CType(CDate(v), Date?))
            ElseIf TypeOf c Is ListControl Then
                DirectCast(c, ListControl).Attributes("DBValue") = NZStr(v)
                AssignDDL(v, c)
            Else
                c.Text = NZStr(v)
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Selects in each list control the value PG_GetSelectDataTable loaded for it, adding it as an item when the list
    ''' lacks it; run after Page.DataBind has filled the lists.
    ''' </summary>
    Public Sub PG_TryAssignListItems(Controls As ControlCollection)
        For Each c As ListControl In AllControls(Controls).OfType(Of ListControl)()
            Dim v As String = c.Attributes("DBValue")
            If v IsNot Nothing Then AssignDDL(v, c, v <> "")
        Next
    End Sub

    ''' <summary>A T-SQL literal of a control's value for a column of type ColType: empty as NULL, dates 'yyyy-MM-dd', numbers plain, text N'...'.</summary>
    Private Function SQLValue(Value As Object, ColType As Type) As String
        If TypeOf Value Is Date Then Return "'" & CDate(Value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        If Trim(NZStr(Value)) = "" Then Return "NULL"
        Return SQLQuotes(Value, If(ColType.IsPrimitive OrElse ColType Is GetType(Decimal), DBType.DBNumeric, DBType.DBStringN))
    End Function

    ''' <summary>
    ''' One T-SQL batch saving the bound input controls (see BoundControls) to the row of Table selected by WhereClause:
    ''' "UPDATE Table SET ... WHERE WhereClause;" then "IF @@ROWCOUNT = 0 BEGIN INSERT INTO Table (KeyColumn, ...)
    ''' VALUES (KeyValue, ...) END". Values are literals (SQLValue). "" when no control names a column.
    ''' </summary>
    Public Function PG_GetUpsertPartSQL(Controls As ControlCollection, Optional Prefix As String = "", Optional Table As String = "", Optional WhereClause As String = "", Optional AllowInsert As Boolean = True, Optional ExcludeColumns As String = "", Optional KeyColumn As String = "", Optional KeyValue As Object = Nothing) As String
        Dim dt As DataTable = Nothing
        ExecSQLDR("SELECT * FROM " & Table & " WHERE 1=0", dt)
        Dim Sets As New List(Of String), Cols As New List(Of String) From {KeyColumn}, Vals As New List(Of String) From {SQLValue(KeyValue, dt.Columns(KeyColumn).DataType)}
        For Each kv As KeyValuePair(Of Control, DataColumn) In BoundControls(Controls, dt, KeyColumn)
            Dim c As Object = kv.Key
            Dim Lit As String = SQLValue(If(TypeOf c Is Telerik.Web.UI.RadDatePicker, c.SelectedDate, If(TypeOf c Is ListControl, c.SelectedValue, c.Text)), kv.Value.DataType)
            Sets.Add(kv.Value.ColumnName & "=" & Lit)
            Cols.Add(kv.Value.ColumnName)
            Vals.Add(Lit)
        Next
        If Sets.Count = 0 Then Return ""
        Return "UPDATE " & Table & " SET " & Join(Sets.ToArray(), ", ") & " WHERE " & WhereClause & ";" & vbNewLine &
               "IF @@ROWCOUNT = 0 BEGIN INSERT INTO " & Table & " (" & Join(Cols.ToArray(), ", ") & ") VALUES (" & Join(Vals.ToArray(), ", ") & ") END"
    End Function

#End Region

End Module
