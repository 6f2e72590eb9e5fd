Imports iKnowledgeBase
Imports iContact
Imports System.Data
Imports System.Web
Imports System.Runtime.CompilerServices
''' <summary>
''' Signup page that gathers a person's details, address, contacts, photo and password, and saves
''' them as a person row, a role row and a login row in one SQL batch. The photo control raises
''' events that keep its thumbnail and the stored role photo in step.
''' </summary>
Public Class OnlineSignup_PRIBEVAN
    Inherits System.Web.UI.Page
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Page fields are rebuilt on each request, so these values do not carry over between postbacks
    ''' unless read back from state.
    ''' </summary>
    Dim PersonID As Integer
    Dim pRoleID As Integer
    Dim LoginID As Integer
    Public dtMembership As New DataTable
    Dim dtTag As New DataTable
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Filling the title list only on the first request keeps a postback from rebuilding it and
        ' losing the user's selection.
        If Page.IsPostBack = False Then
            PG_TryPopulateList(rblTitle)
        End If
    End Sub

    ''' <summary>
    ''' Cancel leaves the page in the same state as a finished signup: both buttons are hidden and
    ''' the info block is shown through its inline style.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        btnSave.Visible = False
        btnCancel.Visible = False

        spEditInfo.Attributes("style") = "display:block;"
    End Sub
    Private Sub DoInsert()
        ' The display name is joined in SQL with + and no separator. For example, middle name
        ' "Wei" and last name "Tan" give "WeiTan". CreatedBy is fixed at 1 and EntityType at 'I'.
        ' @PID falls back to 0 when SCOPE_IDENTITY() returns NULL.
        Dim s As String = "INSERT INTO tblCtcPersons(" _
                         & "Title," _
                         & "Lastname," _
                         & "Firstname," _
                         & "MiddleName," _
                         & "DisplayName," _
                         & "EntityKey," _
                         & "Sex," _
                         & "BirthdayDD," _
                         & "BirthdayMM," _
                         & "BirthdayYY," _
                         & "CreatedBy," _
                         & "CreatedDate," _
                         & "EntityType" _
                         & ") " _
                         & " VALUES(" _
                         & SQLQuotes(rblTitle.SelectedValue, DBType.DBStringN) _
                         & ", " _
                         & SQLQuotes(txtLastName.Text, DBType.DBStringN) _
                         & ", " _
                         & SQLQuotes(txtFirstName.Text, DBType.DBStringN) _
                         & ", " _
                         & SQLQuotes(txtMiddleName.Text, DBType.DBStringN) _
                         & ", " _
                         & SQLQuotes(txtMiddleName.Text, DBType.DBStringN) _
                         & " + " _
                         & SQLQuotes(txtLastName.Text, DBType.DBStringN) _
                         & ", " _
                         & SQLQuotes(txtNRIC.Text, DBType.DBStringN) _
                         & ", " _
                         & SQLQuotes(rblSex.SelectedValue, DBType.DBStringN) _
                         & ", " _
                         & SQLQuotes(ddlBirthdayDD.SelectedValue, DBType.DBStringN) _
                         & ", " _
                         & SQLQuotes(ddlBirthdayMM.SelectedValue, DBType.DBStringN) _
                         & ", " _
                         & SQLQuotes(txtBirthdayYY.Text, DBType.DBStringN) _
                         & ", " _
                         & "1" _
                         & ",GETDATE(),'I'); DECLARE @PID integer; SELECT @PID=ISNULL(SCOPE_IDENTITY(),0);"

        ' The role row holds the address and contact fields and links to the new person through
        ' @PID. A photo InfoID of 0 or less is stored as DBNull. For example, InfoID 0 gives NULL
        ' and InfoID 57 gives 57.
        s = s & "INSERT INTO tblctcRoles(" _
                               & "PostalCode," _
                               & "AddrP1," _
                               & "AddrP2," _
                               & "AddrP3," _
                               & "AddrP4," _
                               & "Tel1," _
                               & "Tel2," _
                               & "Mobile," _
                               & "Email1," _
                               & "PersonID," _
                               & "InfoID," _
                               & "CreatedDate," _
                               & "CreatedBy" _
                               & ") " _
                               & " VALUES(" _
                               & SQLQuotes(txtPostalCode.Text, DBType.DBStringN) _
                               & ", " _
                               & SQLQuotes(txtAddrP1.Text, DBType.DBStringN) _
                               & ", " _
                               & SQLQuotes(txtAddrP2.Text, DBType.DBStringN) _
                               & ", " _
                               & SQLQuotes(txtAddrP3.Text, DBType.DBStringN) _
                               & ", " _
                               & SQLQuotes(txtAddrP4.Text, DBType.DBStringN) _
                               & ", " _
                               & SQLQuotes(txtTel1.Text, DBType.DBStringN) _
                              & ", " _
                               & SQLQuotes(txtTel2.Text, DBType.DBStringN) _
                               & ", " _
                               & SQLQuotes(txtMobile.Text, DBType.DBStringN) _
                               & ", " _
                              & SQLQuotes(txtEmail1.Text, DBType.DBStringN) _
                               & ", " _
                               & "@PID" _
                               & ", " _
                               & SQLQuotes(IIf(qafImgPhoto.InfoID > 0, qafImgPhoto.InfoID, DBNull.Value), DBType.DBNumeric) _
                               & ", GETDATE(),1);"

        ' The login user name is the NRIC text. The stored password is whatever fnSec_GetUserPwd
        ' returns for that name and the typed password. @LID takes the new login's identity.
        s = s & "DECLARE @LID integer; INSERT INTO tblsecLogins(UserName,DispName,Pwd) VALUES(" _
                                & SQLQuotes(txtNRIC.Text, DBType.DBStringN) _
                                & ", " _
                                & SQLQuotes(txtMiddleName.Text, DBType.DBStringN) _
                                & " + " _
                                & SQLQuotes(txtLastName.Text, DBType.DBStringN) _
                                & ", [dbo].[fnSec_GetUserPwd](" _
                               & SQLQuotes(txtNRIC.Text, DBType.DBStringN) _
                                & ", " _
                                & SQLQuotes(txtPwd.Text, DBType.DBStringN) _
                                & ")); SELECT @LID=ISNULL(SCOPE_IDENTITY(),0);"

        ' Links the login to the person. This only works because @PID and @LID were set earlier in
        ' the same batch.
        s = s & "UPDATE tblCtcPersons SET LoginID=@LID WHERE PersonID=@PID"
        Dim sMsg As String = ""

        ExecSQLNonQuery(s, 240, False, sMsg)
        ' The script block is keyed "Succ" on this page type, so it is registered at most once per
        ' response.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "Succ", "<script>alert('Signup successfully.');</script>")
        btnSave.Visible = False
        btnCancel.Visible = False
        spEditInfo.Attributes("style") = "display:block;"
    End Sub
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' DoInsert runs only when every validator on the page has passed.
        If Page.IsValid Then DoInsert()
    End Sub

    ''' <summary>
    ''' After an upload, the control's replaced-file id is set to the saved file id, and the
    ''' thumbnail points to that file. The comparison skips the work when the two ids already match.
    ''' </summary>
    Private Sub qafImgPhoto_OnFileUploaded(ByVal sender As Object, ByVal e As EventArgs) Handles qafImgPhoto.OnFileUploaded
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath _
                & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
    End Sub

    ''' <summary>
    ''' The role id is worked out only once per request, while the field is still 0. It is one less
    ''' than what GetNextNo returns for the lowest RoleID among this person's rows that have no
    ''' Organisation. The value is also kept in ViewState.
    ''' </summary>
    Private Sub qafImgPhoto_OnInfoIDChange(ByVal sender As Object, ByVal e As EventArgs) Handles qafImgPhoto.OnInfoIDChange
        If pRoleID = 0 Then
            pRoleID = GetNextNo("MIN(RoleID)", "tblCtcRoles", "WHERE PersonID = " & PersonID & " AND Organisation IS NULL") - 1
            ViewState("PRoleID") = pRoleID
        End If
        ' Only the role id and the photo InfoID are passed here; every other optional argument is
        ' left at its default.
        iContact.iContact.UpdatePersonRoleContact2(pRoleID, , , , , , , , , , , , , , , , , , , , , , , , , , , , , , qafImgPhoto.InfoID, lblError.Text)
        ' check whether photo is replaced
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath _
                & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
    End Sub
    ''' <summary>
    ''' Returns False when the first character is found in "AEIOU", so a word starting with a vowel
    ''' does not take "a". An empty input also returns False, because InStr finds an empty string at
    ''' position 1.
    ''' </summary>
    Private Function TakesArticleA(ByVal Input As String) As Boolean
        Dim firstLetter As String = Left(Input, 1)
        If InStr("AEIOU", firstLetter) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The country is fixed to "Singapore" for the lookup. The four address lines are passed along
    ''' with the postal code, and the cursor then moves to the second address line.
    ''' </summary>
    Private Sub txtPostalCode_TextChanged(sender As Object, e As EventArgs) Handles txtPostalCode.TextChanged
        Dim s As String = "Singapore"
        iContact.iContact.GetAddressFromCountryPostalCode(s, txtPostalCode.Text, txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text, "")
        txtAddrP2.Focus()
    End Sub

End Class
