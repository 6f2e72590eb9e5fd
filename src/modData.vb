Imports System.Configuration
Imports System.Data.Common
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Data access and form helpers. Connections come from the web.config connection string "VelsaVel"
''' through DbProviderFactories, by its providerName, so only System.Data.Common types are used.
''' </summary>
Public Module modData

    ''' <summary>
    ''' Literal kinds for SQLQuotes: '...' (the default), N'...', or a plain number.
    ''' </summary>
    Public Enum DBType
        DBString = 0
        DBStringN
        DBNumeric
    End Enum

    Private Const ConnName As String = "VelsaVel"
    Private Const DefaultProvider As String = "SqlServer"
    ' Attribute on a list control holding the value loaded for it, for PG_TryAssignListItems.
    Private Const LoadedValueAttr As String = "DBValue"

#Region "Values"

    ''' <summary>
    ''' Nothing and DBNull give Default; anything else its text.
    ''' </summary>
    Public Function NZStr(Value As Object, Optional [Default] As String = "") As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return [Default]
        Return CStr(Value)
    End Function

    ''' <summary>
    ''' Nothing, DBNull and text that is not a number (or too large) give Default.
    ''' </summary>
    Public Function NZInt(Value As Object, Optional [Default] As Integer = 0) As Integer
        If Value Is Nothing OrElse IsDBNull(Value) Then Return [Default]
        Try
            If TypeOf Value Is String Then
                If Not IsNumeric(Trim(Value)) Then Return [Default]
                Return CInt(CDec(Trim(Value)))
            End If
            Return CInt(Value)
        Catch
            Return [Default]
        End Try
    End Function

    ''' <summary>
    ''' Numbers are True when not zero (so COUNT results read as booleans); text reads 1/0, True/False,
    ''' Y/N, Yes/No, T/F, On/Off (any case) and numbers; anything else gives Default.
    ''' </summary>
    Public Function NZBool(Value As Object, Optional [Default] As Boolean = False) As Boolean
        If Value Is Nothing OrElse IsDBNull(Value) Then Return [Default]
        If TypeOf Value Is Boolean Then Return CBool(Value)
        If TypeOf Value Is String Then
            Select Case Trim(Value).ToUpperInvariant()
                Case "TRUE", "Y", "YES", "T", "ON" : Return True
                Case "FALSE", "N", "NO", "F", "OFF" : Return False
            End Select
            If Not IsNumeric(Trim(Value)) Then Return [Default]
        End If
        Try
            Return CDec(Value) <> 0
        Catch
            Return [Default]
        End Try
    End Function

    ''' <summary>
    ''' A T-SQL literal: DBString '...' and DBStringN N'...' with quotes doubled; DBNumeric the number in
    ''' invariant form, or NULL when Value is not numeric. DBNull always gives NULL.
    ''' </summary>
    Public Function SQLQuotes(Value As Object, Optional ValueType As DBType = DBType.DBString) As String
        If Not Value Is Nothing AndAlso IsDBNull(Value) Then Return "NULL"
        Select Case ValueType
            Case DBType.DBNumeric
                If Value Is Nothing OrElse TypeOf Value Is Boolean OrElse Not IsNumeric(Value) Then Return "NULL"
                Try
                    Return CDec(Value).ToString(CultureInfo.InvariantCulture)
                Catch
                    Return CDbl(Value).ToString("R", CultureInfo.InvariantCulture)
                End Try
            Case DBType.DBStringN
                Return "N'" & Replace(NZStr(Value), "'", "''") & "'"
            Case Else
                Return "'" & Replace(NZStr(Value), "'", "''") & "'"
        End Select
    End Function

#End Region

#Region "Execution"

    ''' <summary>
    ''' The web.config connection string "VelsaVel".
    ''' </summary>
    Public ReadOnly Property ConnStr As String
        Get
            Dim cs As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(ConnName)
            If cs Is Nothing Then Return ""
            Return cs.ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Opens a connection for ConnectionString with the providerName of the web.config entry that holds
    ''' it ("SqlServer" when none does).
    ''' </summary>
    Private Function OpenConnection(ConnectionString As String) As DbConnection
        Dim ProviderName As String = DefaultProvider
        For Each cs As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
            If cs.ConnectionString = ConnectionString AndAlso Len(cs.ProviderName) > 0 Then
                ProviderName = cs.ProviderName
                Exit For
            End If
        Next
        Dim conn As DbConnection = DbProviderFactories.GetFactory(ProviderName).CreateConnection()
        conn.ConnectionString = ConnectionString
        conn.Open()
        Return conn
    End Function

    Private Function NewCommand(conn As DbConnection, SQL As String, TimeOut As Integer) As DbCommand
        Dim cmd As DbCommand = conn.CreateCommand()
        cmd.CommandText = SQL
        If TimeOut > 0 Then cmd.CommandTimeout = TimeOut
        Return cmd
    End Function

    ''' <summary>
    ''' Logs a failed statement and hands its message back; rethrows when asked.
    ''' </summary>
    Private Sub HandleError(Caller As String, SQL As String, ex As Exception, ByRef ErrMsg As String, ThrowOnError As Boolean)
        ErrMsg = ex.Message
        ModuleLog("VelsaVel.modData." & Caller & " Err: " & ex.Message & " SQL: " & SQL, SeverityLvl.ErrorNotify)
        If ThrowOnError Then Throw ex
    End Sub

    ''' <summary>
    ''' Runs SQL and puts its first result set in dt (always a new table: empty when there is no row or on
    ''' failure). Returns the number of rows; 0 on failure, which is logged and given in ErrMsg.
    ''' </summary>
    Public Function ExecSQLDR(SQL As String, ByRef dt As DataTable, Optional TimeOut As Integer = 240, Optional ThrowOnError As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        Dim Result As New DataTable
        ErrMsg = ""
        Try
            Using conn As DbConnection = OpenConnection(ConnStr)
                Using cmd As DbCommand = NewCommand(conn, SQL, TimeOut)
                    Using rdr As DbDataReader = cmd.ExecuteReader()
                        ' Statements without a result set (SET, UPDATE ...) before the first SELECT are passed over.
                        Do While rdr.FieldCount = 0
                            If Not rdr.NextResult() Then Exit Do
                        Loop
                        Result = ReadTable(rdr)
                    End Using
                End Using
            End Using
            dt = Result
            Return Result.Rows.Count
        Catch ex As Exception
            dt = New DataTable
            HandleError("ExecSQLDR", SQL, ex, ErrMsg, ThrowOnError)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Copies the reader's current result set into a table. Columns take the provider's field types; if a
    ''' value does not fit its column's type, every column is read as Object instead.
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
        Catch ex As Exception
            Return BuildTable(rdr, Rows, False)
        End Try
    End Function

    Private Function BuildTable(rdr As DbDataReader, Rows As List(Of Object()), Typed As Boolean) As DataTable
        Dim dt As New DataTable
        For i As Integer = 0 To rdr.FieldCount - 1
            Dim Name As String = rdr.GetName(i), ColType As Type = Nothing
            If Typed Then
                Try
                    ColType = rdr.GetFieldType(i)
                Catch
                End Try
            End If
            If ColType Is Nothing Then ColType = GetType(Object)
            ' Unnamed columns get DataTable's own names; repeated names a number (PersonID, PersonID1).
            If Len(Name) > 0 AndAlso dt.Columns.Contains(Name) Then
                Dim n As Integer = 1
                Do While dt.Columns.Contains(Name & n)
                    n += 1
                Loop
                Name = Name & n
            End If
            dt.Columns.Add(Name, ColType)
        Next
        dt.BeginLoadData()
        For Each Values As Object() In Rows
            dt.LoadDataRow(Values, True)
        Next
        dt.EndLoadData()
        Return dt
    End Function

    ''' <summary>
    ''' The first column of the first row of the first result set; Nothing when there is none or on
    ''' failure (logged, message in ErrMsg).
    ''' </summary>
    Public Function ExecSQLScalar(SQL As String, Optional TimeOut As Integer = 240, Optional ThrowOnError As Boolean = False, Optional ByRef ErrMsg As String = "") As Object
        Return ScalarOn(ConnStr, SQL, TimeOut, ThrowOnError, ErrMsg)
    End Function

    ''' <summary>
    ''' ExecSQLScalar on the given connection string.
    ''' </summary>
    Public Function ExecSQLScalarCustom(SQL As String, ConnectionString As String) As Object
        Return ScalarOn(ConnectionString, SQL, 240, False, "")
    End Function

    Private Function ScalarOn(ConnectionString As String, SQL As String, TimeOut As Integer, ThrowOnError As Boolean, ByRef ErrMsg As String) As Object
        ErrMsg = ""
        Try
            Using conn As DbConnection = OpenConnection(ConnectionString)
                Using cmd As DbCommand = NewCommand(conn, SQL, TimeOut)
                    Return cmd.ExecuteScalar()
                End Using
            End Using
        Catch ex As Exception
            HandleError("ExecSQLScalar", SQL, ex, ErrMsg, ThrowOnError)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs SQL and returns the number of rows it changed; 0 on failure (logged, message in ErrMsg).
    ''' </summary>
    Public Function ExecSQLNonQuery(SQL As String, Optional TimeOut As Integer = 240, Optional ThrowOnError As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        ErrMsg = ""
        Try
            Using conn As DbConnection = OpenConnection(ConnStr)
                Using cmd As DbCommand = NewCommand(conn, SQL, TimeOut)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            HandleError("ExecSQLNonQuery", SQL, ex, ErrMsg, ThrowOnError)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The value of "SELECT Expression FROM Table WhereClause" plus 1, NULL (or no row) counting as 0.
    ''' WhereClause includes its WHERE.
    ''' </summary>
    Public Function GetNextNo(Expression As String, Table As String, WhereClause As String, Optional TimeOut As Integer = 240) As Integer
        Return NZInt(ExecSQLScalar("SELECT " & Expression & " FROM " & Table & " " & WhereClause, TimeOut), 0) + 1
    End Function

#End Region

#Region "Form helpers"

    ''' <summary>
    ''' Selects the item whose value, else text, equals Value (IgnoreCase: compared without case). When
    ''' none does and AddIfMissing is set, Value is added as an item (text AddText, else Value) at index
    ''' AddIndex (at the end when out of range) and selected. Returns whether an item is selected.
    ''' </summary>
    Public Function AssignDDL(Value As Object, DDL As ListControl, Optional AddIfMissing As Boolean = False, Optional AddText As String = "", Optional AddIndex As Integer = -1, Optional IgnoreCase As Boolean = True) As Boolean
        Dim s As String = NZStr(Value)
        Dim cmp As StringComparison = IIf(IgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        Dim Found As ListItem = Nothing
        For Each li As ListItem In DDL.Items
            If String.Equals(li.Value, s, cmp) Then Found = li : Exit For
        Next
        If Found Is Nothing Then
            For Each li As ListItem In DDL.Items
                If String.Equals(li.Text, s, cmp) Then Found = li : Exit For
            Next
        End If
        If Found Is Nothing AndAlso AddIfMissing Then
            Found = New ListItem(IIf(Len(AddText) > 0, AddText, s), s)
            If AddIndex >= 0 AndAlso AddIndex <= DDL.Items.Count Then DDL.Items.Insert(AddIndex, Found) Else DDL.Items.Add(Found)
        End If
        DDL.ClearSelection()
        If Found Is Nothing Then Return False
        Found.Selected = True
        Return True
    End Function

    ''' <summary>
    ''' Every control in the tree below Parent (not Parent itself), depth first.
    ''' </summary>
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
    ''' Replaces List's items with tblCtcLookup's rows of category Cat (value LookupKey, text
    ''' Description, in DispOrder), a drop-down list getting an empty first item. Leaves List as it is
    ''' when the category has no rows.
    ''' </summary>
    Private Function FillFromLookup(List As ListControl, Cat As String) As Boolean
        Dim dt As DataTable = Nothing
        If Len(Cat) = 0 Then Return False
        If ExecSQLDR("SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat=" & SQLQuotes(Cat, DBType.DBStringN) & " ORDER BY DispOrder, Description", dt) = 0 Then Return False
        List.Items.Clear()
        If TypeOf List Is DropDownList Then List.Items.Add(New ListItem("", ""))
        For Each dr As DataRow In dt.Rows
            Dim Key As String = NZStr(dr("LookupKey"))
            List.Items.Add(New ListItem(NZStr(dr("Description"), Key), Key))
        Next
        Return True
    End Function

    ''' <summary>
    ''' Fills each list control in the tree from tblCtcLookup, its ID being the LookupCat; lists whose ID
    ''' names no category stay as they are.
    ''' </summary>
    Public Sub PG_PopulateListItems(Controls As ControlCollection)
        For Each c As Control In AllControls(Controls)
            If TypeOf c Is ListControl Then FillFromLookup(c, c.ID)
        Next
    End Sub

    ''' <summary>
    ''' Fills List from tblCtcLookup, the LookupCat being its ID less a lower-case type prefix (rblTitle:
    ''' Title). Returns whether the category had rows.
    ''' </summary>
    Public Function PG_TryPopulateList(List As ListControl) As Boolean
        Return FillFromLookup(List, System.Text.RegularExpressions.Regex.Replace(NZStr(List.ID), "^[a-z]+(?=[A-Z0-9_])", ""))
    End Function

    ''' <summary>
    ''' The input controls in the tree (text boxes, list controls, check boxes, date pickers) whose ID, less
    ''' Prefix, is a column of dt and not in the comma-separated ExcludeColumns; one control per column,
    ''' the first found.
    ''' </summary>
    Private Function BoundControls(Controls As ControlCollection, Prefix As String, dt As DataTable, ExcludeColumns As String) As List(Of KeyValuePair(Of Control, DataColumn))
        Dim Result As New List(Of KeyValuePair(Of Control, DataColumn)), Used As New List(Of DataColumn)
        Dim Excluded As New List(Of String)
        For Each s As String In Split(NZStr(ExcludeColumns), ",")
            If Len(Trim(s)) > 0 Then Excluded.Add(Trim(s).ToUpperInvariant())
        Next
        For Each c As Control In AllControls(Controls)
            If Not (TypeOf c Is TextBox OrElse TypeOf c Is ListControl OrElse TypeOf c Is CheckBox OrElse TypeOf c Is Telerik.Web.UI.RadDatePicker) Then Continue For
            Dim ID As String = NZStr(c.ID)
            If Len(ID) = 0 OrElse Not ID.StartsWith(NZStr(Prefix), StringComparison.OrdinalIgnoreCase) Then Continue For
            ID = ID.Substring(Len(NZStr(Prefix)))
            If Not dt.Columns.Contains(ID) OrElse Excluded.Contains(ID.ToUpperInvariant()) Then Continue For
            Dim col As DataColumn = dt.Columns(ID)
            If Used.Contains(col) Then Continue For
            Used.Add(col)
            Result.Add(New KeyValuePair(Of Control, DataColumn)(c, col))
        Next
        Return Result
    End Function

    Private Function ToDate(Value As Object) As Date?
        If Value Is Nothing OrElse IsDBNull(Value) Then Return Nothing
        If TypeOf Value Is Date Then Return CDate(Value)
        Dim d As Date
        If Date.TryParse(CStr(Value), CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse Date.TryParse(CStr(Value), d) Then Return d
        Return Nothing
    End Function

    ''' <summary>
    ''' Selects "SELECT * FROM Table WHERE WhereClause" and, when there is a row, sets every bound input
    ''' control (see BoundControls) from it: text boxes (dates as yyyy-MM-dd), check boxes, date pickers,
    ''' and list controls, whose value is also kept for PG_TryAssignListItems. Returns the table (empty on
    ''' failure).
    ''' </summary>
    Public Function PG_GetSelectDataTable(Controls As ControlCollection, Optional Prefix As String = "", Optional Table As String = "", Optional WhereClause As String = "", Optional ExcludeColumns As String = "") As DataTable
        Dim dt As DataTable = Nothing
        ExecSQLDR("SELECT * FROM " & Table & IIf(Len(Trim(WhereClause)) > 0, " WHERE " & WhereClause, ""), dt)
        If dt.Rows.Count = 0 Then Return dt
        Dim dr As DataRow = dt.Rows(0)
        For Each kv As KeyValuePair(Of Control, DataColumn) In BoundControls(Controls, Prefix, dt, ExcludeColumns)
            Dim v As Object = dr(kv.Value), c As Control = kv.Key
            If TypeOf c Is Telerik.Web.UI.RadDatePicker Then
                DirectCast(c, Telerik.Web.UI.RadDatePicker).SelectedDate = ToDate(v)
            ElseIf TypeOf c Is CheckBox Then
                DirectCast(c, CheckBox).Checked = NZBool(v, False)
            ElseIf TypeOf c Is ListControl Then
                DirectCast(c, ListControl).Attributes(LoadedValueAttr) = NZStr(v)
                AssignDDL(v, c)
            ElseIf TypeOf v Is Date Then
                DirectCast(c, TextBox).Text = CDate(v).ToString(IIf(CDate(v).TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
            Else
                DirectCast(c, TextBox).Text = NZStr(v)
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Selects in each list control the value PG_GetSelectDataTable loaded for it (kept in its DBValue
    ''' attribute, which markup may also set), adding it as an item when the list lacks it; run after
    ''' Page.DataBind has filled the lists.
    ''' </summary>
    Public Sub PG_TryAssignListItems(Controls As ControlCollection)
        For Each c As Control In AllControls(Controls)
            If TypeOf c Is ListControl Then
                Dim v As String = DirectCast(c, ListControl).Attributes(LoadedValueAttr)
                If v IsNot Nothing Then AssignDDL(v, c, Len(v) > 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A T-SQL literal of a control's value for column ColType: empty or NULL as NULL, dates
    ''' 'yyyy-MM-dd' (with the time when it has one), booleans 1/0, numbers plain, text N'...'.
    ''' </summary>
    Private Function SQLValue(Value As Object, ColType As Type) As String
        If Value Is Nothing OrElse IsDBNull(Value) Then Return "NULL"
        If TypeOf Value Is String Then
            If Len(Trim(Value)) = 0 Then Return "NULL"
            If ColType Is GetType(Date) Then Value = ToDate(Value) : If Value Is Nothing Then Return "NULL"
            If ColType Is GetType(Boolean) Then Value = NZBool(Value, False)
        End If
        If TypeOf Value Is Date Then
            Return "'" & CDate(Value).ToString(IIf(CDate(Value).TimeOfDay.Ticks = 0, "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture) & "'"
        ElseIf TypeOf Value Is Boolean Then
            Return IIf(CBool(Value), "1", "0")
        End If
        Select Case Type.GetTypeCode(ColType)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return SQLQuotes(Value, DBType.DBNumeric)
        End Select
        Return SQLQuotes(Value, DBType.DBStringN)
    End Function

    ''' <summary>
    ''' One T-SQL batch saving the bound input controls (see BoundControls) to the row of Table selected by
    ''' WhereClause: "UPDATE Table SET ... WHERE WhereClause;" and, when AllowInsert, "IF @@ROWCOUNT = 0 BEGIN
    ''' INSERT INTO Table (KeyColumn, ...) VALUES (KeyValue, ...) END". Values are literals (SQLValue). ""
    ''' when no control names a column.
    ''' </summary>
    Public Function PG_GetUpsertPartSQL(Controls As ControlCollection, Optional Prefix As String = "", Optional Table As String = "", Optional WhereClause As String = "", Optional AllowInsert As Boolean = True, Optional ExcludeColumns As String = "", Optional KeyColumn As String = "", Optional KeyValue As Object = Nothing) As String
        Dim dt As DataTable = Nothing
        ExecSQLDR("SELECT * FROM " & Table & " WHERE 1=0", dt)
        Dim Sets As New List(Of String), Cols As New List(Of String), Vals As New List(Of String)
        For Each kv As KeyValuePair(Of Control, DataColumn) In BoundControls(Controls, Prefix, dt, ExcludeColumns & "," & KeyColumn)
            Dim c As Control = kv.Key, v As Object
            If TypeOf c Is Telerik.Web.UI.RadDatePicker Then
                Dim d As Date? = DirectCast(c, Telerik.Web.UI.RadDatePicker).SelectedDate
                v = IIf(d.HasValue, d.GetValueOrDefault(), DBNull.Value)
            ElseIf TypeOf c Is CheckBox Then
                v = DirectCast(c, CheckBox).Checked
            ElseIf TypeOf c Is ListControl Then
                v = DirectCast(c, ListControl).SelectedValue
            Else
                v = DirectCast(c, TextBox).Text
            End If
            Dim Lit As String = SQLValue(v, kv.Value.DataType)
            Sets.Add(kv.Value.ColumnName & "=" & Lit)
            Cols.Add(kv.Value.ColumnName)
            Vals.Add(Lit)
        Next
        If Sets.Count = 0 Then Return ""
        Dim SQL As String = "UPDATE " & Table & " SET " & Join(Sets.ToArray(), ", ") & IIf(Len(Trim(WhereClause)) > 0, " WHERE " & WhereClause, "") & ";"
        If AllowInsert Then
            If Len(KeyColumn) > 0 Then
                Dim KeyType As Type = If(dt.Columns.Contains(KeyColumn), dt.Columns(KeyColumn).DataType, GetType(String))
                Cols.Insert(0, KeyColumn)
                Vals.Insert(0, SQLValue(KeyValue, KeyType))
            End If
            SQL &= vbNewLine & "IF @@ROWCOUNT = 0 BEGIN INSERT INTO " & Table & " (" & Join(Cols.ToArray(), ", ") & ") VALUES (" & Join(Vals.ToArray(), ", ") & ") END"
        End If
        Return SQL
    End Function

#End Region

End Module
