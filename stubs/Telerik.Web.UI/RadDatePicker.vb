' Stand-in for the commercial control suite's RadDatePicker (Telerik.Web.UI is not available here): a date
' input (an HTML date field) whose SelectedDate is a Nullable Date, Nothing when the input is empty.
' The posted text is read as yyyy-MM-dd first, then as any date the invariant or current culture reads.
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls

<ToolboxData("<{0}:RadDatePicker runat=""server""></{0}:RadDatePicker>")>
Public Class RadDatePicker
    Inherits WebControl
    Implements IPostBackDataHandler

    Public Event SelectedDateChanged As EventHandler

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Input)
    End Sub

    ''' <summary>The chosen date, or Nothing when none is chosen.</summary>
    Public Property SelectedDate As Nullable(Of Date)
        Get
            Dim o As Object = ViewState("SelectedDate")
            If o Is Nothing Then Return Nothing
            Return CDate(o)
        End Get
        Set(value As Nullable(Of Date))
            If value.HasValue Then
                ViewState("SelectedDate") = value.Value
            Else
                ViewState.Remove("SelectedDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' SelectedDate for data binding: reads the date or DBNull.Value; takes a Date, a date text, or
    ''' Nothing/DBNull/empty text for none.
    ''' </summary>
    Public Property DbSelectedDate As Object
        Get
            If SelectedDate.HasValue Then Return SelectedDate.Value
            Return DBNull.Value
        End Get
        Set(value As Object)
            SelectedDate = ToDate(value)
        End Set
    End Property

    Private Shared Function ToDate(ByVal value As Object) As Nullable(Of Date)
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        If TypeOf value Is Date Then Return CDate(value)
        Return ParseText(CStr(value))
    End Function

    Private Shared Function ParseText(ByVal text As String) As Nullable(Of Date)
        If text Is Nothing Then Return Nothing
        text = text.Trim()
        If text.Length = 0 Then Return Nothing
        Dim d As Date
        If Date.TryParseExact(text, New String() {"yyyy-MM-dd", "yyyy-MM-dd-HH-mm-ss", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-dd HH:mm:ss"},
                              CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        If Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        If Page IsNot Nothing Then Page.RegisterRequiresPostBack(Me)
    End Sub

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Type, "date")
        writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
        If SelectedDate.HasValue Then
            writer.AddAttribute(HtmlTextWriterAttribute.Value, SelectedDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        End If
        MyBase.AddAttributesToRender(writer)
    End Sub

    Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        If Not IsEnabled Then Return False
        Dim posted As String = postCollection(postDataKey)
        If posted Is Nothing Then Return False
        Dim newDate As Nullable(Of Date) = ParseText(posted)
        Dim old As Nullable(Of Date) = SelectedDate
        SelectedDate = newDate
        Return Not Nullable.Equals(old, newDate)
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        RaiseEvent SelectedDateChanged(Me, EventArgs.Empty)
    End Sub

End Class
