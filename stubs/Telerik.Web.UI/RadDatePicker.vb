' Stand-in for the commercial control suite's RadDatePicker (Telerik.Web.UI is not available here): a date input
' (an HTML date field, posting yyyy-MM-dd) whose SelectedDate is a Nullable Date, Nothing when the input is empty.
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class RadDatePicker
    Inherits WebControl
    Implements IPostBackDataHandler

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Input)
    End Sub

    Public Property SelectedDate As Date?
        Get
            Return CType(ViewState("SelectedDate"), Date?)
        End Get
        Set(value As Date?)
            ViewState("SelectedDate") = value
        End Set
    End Property

    Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
        writer.AddAttribute("type", "date")
        writer.AddAttribute("name", UniqueID)
        If SelectedDate.HasValue Then writer.AddAttribute("value", SelectedDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        MyBase.AddAttributesToRender(writer)
    End Sub

    Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
        Dim d As Date
        SelectedDate = If(Date.TryParseExact(postCollection(postDataKey), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d), d, CType(Nothing, Date?))
        Return False
    End Function

    Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
    End Sub

End Class
