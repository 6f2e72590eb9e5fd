' Stand-in for the host application's iKnowledgeBase.QuickAttachFile: an upload control (a file input and a
' button: an image button showing ImageUrl when set, else a submit button showing Text); the file input's
' name is the control's UniqueID, the button's UniqueID & "$btn". It makes the page's
' form multipart. On a postback that carries a file for it, it stores the file in the knowledge-base store
' through KBAPI (named SaveAsName plus the file's extension, "Photo.<ext>" by default): when InfoID is 0 it
' first makes a new nugget and sets InfoID; when AttachmentReplacesFileID is set that file is replaced. Then
' SavedFileID holds the new FileID, OnInfoIDChange is raised when the nugget is new, and OnFileUploaded.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

<ToolboxData("<{0}:QuickAttachFile runat=""server""></{0}:QuickAttachFile>")>
Public Class QuickAttachFile
    Inherits WebControl
    Implements INamingContainer

    ''' <summary>Raised after a file was stored into a nugget this control made (InfoID was 0).</summary>
    Public Event OnInfoIDChange As EventHandler
    ''' <summary>Raised after a file was stored; SavedFileID holds its FileID.</summary>
    Public Event OnFileUploaded As EventHandler

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Span)
    End Sub

    ''' <summary>The nugget the file goes into; 0: a new nugget is made on upload.</summary>
    Public Property InfoID As Integer
        Get
            Return CInt(If(ViewState("InfoID"), 0))
        End Get
        Set(value As Integer)
            ViewState("InfoID") = value
        End Set
    End Property

    ''' <summary>The image shown as the upload button (empty: a plain button showing Text).</summary>
    Public Property ImageUrl As String
        Get
            Return CStr(If(ViewState("ImageUrl"), ""))
        End Get
        Set(value As String)
            ViewState("ImageUrl") = value
        End Set
    End Property

    ''' <summary>The button's text (tool tip of the image button).</summary>
    Public Property Text As String
        Get
            Return CStr(If(ViewState("Text"), "Upload"))
        End Get
        Set(value As String)
            ViewState("Text") = value
        End Set
    End Property

    ''' <summary>A file of the nugget that the next upload replaces; 0: the upload adds a file.</summary>
    Public Property AttachmentReplacesFileID As Integer
        Get
            Return CInt(If(ViewState("AttachmentReplacesFileID"), 0))
        End Get
        Set(value As Integer)
            ViewState("AttachmentReplacesFileID") = value
        End Set
    End Property

    ''' <summary>The FileID of the file stored by the last upload (0: none yet).</summary>
    Public Property SavedFileID As Integer
        Get
            Return CInt(If(ViewState("SavedFileID"), 0))
        End Get
        Private Set(value As Integer)
            ViewState("SavedFileID") = value
        End Set
    End Property

    ''' <summary>Name the file is stored under, before its extension; empty: the uploaded file's own name.</summary>
    Public Property SaveAsName As String
        Get
            Return CStr(If(ViewState("SaveAsName"), "Photo"))
        End Get
        Set(value As String)
            ViewState("SaveAsName") = value
        End Set
    End Property

    Private ReadOnly Property FileInputName As String
        Get
            Return UniqueID
        End Get
    End Property

    Private ReadOnly Property ButtonName As String
        Get
            Return UniqueID & "$btn"
        End Get
    End Property

    Protected Overrides Sub OnInit(e As EventArgs)
        MyBase.OnInit(e)
        SetMultipart()
    End Sub

    ''' <summary>
    ''' The page's Load has run by now (it sets InfoID and AttachmentReplacesFileID), so a posted file is
    ''' stored here, before the page's click events.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If Page Is Nothing OrElse Not Page.IsPostBack OrElse Not IsEnabled Then Exit Sub
        Dim posted As HttpPostedFile = Page.Request.Files(FileInputName)
        If posted Is Nothing OrElse posted.ContentLength <= 0 OrElse String.IsNullOrEmpty(posted.FileName) Then Exit Sub

        Dim newNugget As Boolean = False
        If InfoID <= 0 Then
            InfoID = KBAPI.CreateInfoNugget(SaveAsName)
            newNugget = True
        End If
        SavedFileID = KBAPI.SavePostedFileToNugget(InfoID, posted, SaveAsName, AttachmentReplacesFileID)
        If newNugget Then RaiseEvent OnInfoIDChange(Me, EventArgs.Empty)
        RaiseEvent OnFileUploaded(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        SetMultipart()
    End Sub

    Private Sub SetMultipart()
        If Page IsNot Nothing AndAlso Page.Form IsNot Nothing Then Page.Form.Enctype = "multipart/form-data"
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Type, "file")
        writer.AddAttribute(HtmlTextWriterAttribute.Name, FileInputName)
        writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID & "_file")
        If Not IsEnabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()

        If ImageUrl.Length > 0 Then
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "image")
            writer.AddAttribute(HtmlTextWriterAttribute.Src, ResolveClientUrl(ImageUrl))
            writer.AddAttribute(HtmlTextWriterAttribute.Alt, Text)
            writer.AddAttribute(HtmlTextWriterAttribute.Title, Text)
        Else
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "submit")
            writer.AddAttribute(HtmlTextWriterAttribute.Value, Text)
        End If
        writer.AddAttribute(HtmlTextWriterAttribute.Name, ButtonName)
        writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID & "_btn")
        If Not IsEnabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
        writer.RenderBeginTag(HtmlTextWriterTag.Input)
        writer.RenderEndTag()
    End Sub

End Class
