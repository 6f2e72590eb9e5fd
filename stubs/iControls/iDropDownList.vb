' Stand-in for the host application's iControls.iDropDownList: a DropDownList filled from a query.
' Populate runs SQLString on ConnectionString (the provider is that of the web.config connection string
' with the same text, else "SqlServer"; empty ConnectionString: the "VelsaVel" connection string) through
' DbProviderFactories; first column = item text, second column (when there is one) = item value.
Imports System.Configuration
Imports System.Data
Imports System.Data.Common
Imports System.Web.UI
Imports System.Web.UI.WebControls

<ToolboxData("<{0}:iDropDownList runat=""server""></{0}:iDropDownList>")>
Public Class iDropDownList
    Inherits DropDownList

    Public Property ConnectionString As String
        Get
            Return CStr(If(ViewState("ConnectionString"), ""))
        End Get
        Set(value As String)
            ViewState("ConnectionString") = value
        End Set
    End Property

    Public Property SQLString As String
        Get
            Return CStr(If(ViewState("SQLString"), ""))
        End Get
        Set(value As String)
            ViewState("SQLString") = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the items with the rows of SQLString, the blank item (blankText/blankValue) first when
    ''' addBlank, and keeps the selected value when the new items hold it.
    ''' </summary>
    Public Sub Populate(Optional ByVal addBlank As Boolean = False, Optional ByVal blankText As String = "", Optional ByVal blankValue As String = "")
        Dim previous As String = Nothing
        If SelectedIndex >= 0 AndAlso Items.Count > 0 Then previous = SelectedItem.Value

        Dim newItems As New List(Of ListItem)
        If addBlank Then newItems.Add(New ListItem(If(blankText, ""), If(blankValue, "")))
        If SQLString.Trim().Length > 0 Then
            Using conn As DbConnection = OpenConnection(ConnectionString)
                Using cmd As DbCommand = conn.CreateCommand()
                    cmd.CommandText = SQLString
                    Using rdr As DbDataReader = cmd.ExecuteReader()
                        Do
                            If rdr.FieldCount > 0 Then
                                While rdr.Read()
                                    Dim text As String = ToText(rdr.GetValue(0))
                                    Dim value As String = If(rdr.FieldCount > 1, ToText(rdr.GetValue(1)), text)
                                    newItems.Add(New ListItem(text, value))
                                End While
                                Exit Do
                            End If
                        Loop While rdr.NextResult()
                    End Using
                End Using
            End Using
        End If

        Items.Clear()
        ClearSelection()
        For Each li As ListItem In newItems
            Items.Add(li)
        Next
        If previous IsNot Nothing Then
            Dim found As ListItem = Items.FindByValue(previous)
            If found IsNot Nothing Then found.Selected = True
        End If
    End Sub

    Private Shared Function ToText(ByVal v As Object) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
        Return Convert.ToString(v, Globalization.CultureInfo.CurrentCulture)
    End Function

    Private Shared Function OpenConnection(ByVal connStr As String) As DbConnection
        Dim providerName As String = "SqlServer"
        Dim settings As ConnectionStringSettings = Nothing
        If String.IsNullOrEmpty(connStr) Then
            settings = ConfigurationManager.ConnectionStrings("VelsaVel")
        Else
            For Each cs As ConnectionStringSettings In ConfigurationManager.ConnectionStrings
                If String.Equals(cs.ConnectionString, connStr, StringComparison.Ordinal) Then
                    settings = cs
                    Exit For
                End If
            Next
        End If
        If settings IsNot Nothing Then
            If String.IsNullOrEmpty(connStr) Then connStr = settings.ConnectionString
            If Not String.IsNullOrEmpty(settings.ProviderName) Then providerName = settings.ProviderName
        End If
        Dim conn As DbConnection = DbProviderFactories.GetFactory(providerName).CreateConnection()
        conn.ConnectionString = connStr
        conn.Open()
        Return conn
    End Function

End Class
