' Stand-in for the host application's iKnowledgeBase.QuickAttachFile: an upload control (a file input named by the
' control's UniqueID, and an image button showing ImageUrl with Text as its tool tip) that makes the page's form
' multipart. On a postback that carries a file for it, it stores the file in the knowledge-base store through KBAPI
' as "Photo.<extension>": when InfoID is 0 it first makes a new nugget and sets InfoID; when AttachmentReplacesFileID
' is set that file is replaced. Then SavedFileID holds the new FileID, OnInfoIDChange is raised when the nugget is
' new, and OnFileUploaded.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class QuickAttachFile
    Inherits WebControl

    Public Event OnInfoIDChange As EventHandler
    Public Event OnFileUploaded As EventHandler

    Public Property InfoID As Integer
    Public Property ImageUrl As String = ""
    Public Property Text As String = ""
    Public Property AttachmentReplacesFileID As Integer
    ''' <summary>The FileID of the file this request's upload stored.</summary>
    Public Property SavedFileID As Integer

    ' InfoID, ImageUrl, Text and AttachmentReplacesFileID live on across postbacks in the view state.
    Protected Overrides Function SaveViewState() As Object
        Return New Object() {MyBase.SaveViewState(), InfoID, ImageUrl, Text, AttachmentReplacesFileID}
    End Function

    Protected Overrides Sub LoadViewState(state As Object)
        Dim s() As Object = state
        MyBase.LoadViewState(s(0))
        InfoID = s(1) : ImageUrl = s(2) : Text = s(3) : AttachmentReplacesFileID = s(4)
    End Sub

    ' The page's Load has run by now (it sets InfoID and AttachmentReplacesFileID), so a posted file is stored here,
    ' before the page's click events.
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Dim posted As HttpPostedFile = Page.Request.Files(UniqueID)
        If posted Is Nothing OrElse posted.ContentLength = 0 Then Exit Sub
        Dim NewNugget As Boolean = InfoID = 0
        If NewNugget Then InfoID = KBAPI.CreateInfoNugget("Photo")
        SavedFileID = KBAPI.SavePostedFileToNugget(InfoID, posted, "Photo", AttachmentReplacesFileID)
        If NewNugget Then RaiseEvent OnInfoIDChange(Me, EventArgs.Empty)
        RaiseEvent OnFileUploaded(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        Page.Form.Enctype = "multipart/form-data"
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.Write("<input type=""file"" name=""" & UniqueID & """ /><input type=""image"" src=""" & HttpUtility.HtmlAttributeEncode(ImageUrl) &
                     """ title=""" & HttpUtility.HtmlAttributeEncode(Text) & """ />")
    End Sub

End Class
