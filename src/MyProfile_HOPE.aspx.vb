Imports IGWebAppSecure.iGProduct
Imports IGWebAppSecure.Main
Imports iControls.iDropDownList
Imports iContact.iContact
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports IGWebAppSecure
Imports iKnowledgeBase.KBAPI
Imports VelsaVel.modSupport
Imports Telerik.Web.UI

Partial Public Class MyProfile_HOPE
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Person whose profile is shown. It is set again on every request in Page_Load, from the PID
    ''' query value or from the current login, because the field does not survive postbacks.
    ''' </summary>
    Dim PersonID As Integer
    ''' <summary>
    ''' Personal role of PersonID. LoadOthers, LoadTag, LoadRelation, the relation methods and the
    ''' Update methods all key their SQL on it. It can be 0, and the photo handler derives a role
    ''' when it is.
    ''' </summary>
    Dim pRoleID As Integer
    Dim LoginID As Integer
    ''' <summary>
    ''' Filled by LoadMembership just before Page.DataBind. Being public, it can be read by the
    ''' data-binding expressions that call evaluates.
    ''' </summary>
    Public dtMembership As New DataTable
    ''' <summary>
    ''' Ministry tag rows built by LoadTag. After the first load they are cached in ViewState
    ''' "dttag", so a delete can drop the same row by index without querying again.
    ''' </summary>
    Dim dtTag As New DataTable

    ''' <summary>
    ''' The person and role are worked out on every request, postbacks included. Everything inside
    ''' the IsPostBack test runs only on the first request, because postbacks restore control values
    ''' from ViewState.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoginID = NZInt(GetCurrentLoginID)
        ' An explicit PID opens that person's record. It requires edit permission on that person;
        ' without it the page is closed with a message.
        If Not String.IsNullOrEmpty(Request.QueryString("PID")) Then
            PersonID = Integer.Parse(Request.QueryString("PID"))
            pRoleID = NZInt(GetPersonalRoleID(Integer.Parse(Request.QueryString("PID"))))
            If Not HavePersonPermission(PersonID, iContact.iContact.Permission.Edit) Then CloseMe("You do not have permission to view this record.")
        Else
            ' With no PID the profile is the logged-in user's own: the first PersonID linked to
            ' the login in vwCtcPRoles.
            PersonID = NZInt(ExecSQLScalar("SELECT TOP 1 PersonID FROM vwCtcPRoles WHERE LoginID=" & LoginID))
            pRoleID = NZInt(GetPersonalRoleID(PersonID))
        End If
        ' This runs on postbacks too, so the relation preview panel stays in step with the list.
        ' Index 0 is the "- Select a Relation -" placeholder added by Populate(True, ...).
        If ddlRelation.SelectedIndex > 0 Then : RelationInfo.Attributes("style") = "DISPLAY: block;" : Else : RelationInfo.Attributes("style") = "DISPLAY: none;" : End If

        If Not Page.IsPostBack Then
            'Populate Title 
            PG_TryPopulateList(rblTitle)

            'Load Personal Particulars
            LoadParticulars(PersonID)
            ' With no argument the form starts read-only. Fields unlock only through btnEdit. This
            ' must follow LoadParticulars, because the NRIC rules in editForm test the loaded NRIC
            ' text.
            editForm()

            'Load Roels
            LoadRoles(PersonID, pRoleID)

            'Load MemberShip Info
            LoadMembership()

            'Load Tag
            LoadTag()

            ' Cached after LoadTag has finished reshaping the table, so the cached row indices
            ' match the dgTag item indices that dgTag_ItemCommand uses on delete.
            Me.ViewState("dttag") = dtTag
            'Load Others
            LoadOthers()

            'Load User Group
            Dim UseOldGroups As String = NZStr(ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupCat='UseOldGroups'"))
            ' The UseOldGroups lookup description picks which group grid is visible; an unparsable
            ' value falls back to False. Both grids are still loaded below.
            Dim bUseNormalGroup As Boolean = NZBool(UseOldGroups, False)
            dgNormalGroups.Visible = bUseNormalGroup
            gvGroups.Visible = Not bUseNormalGroup

            loadGroups(PersonID)
            loadNormalGroups(PersonID)

            ' ddlCountry is filled from ConnStr with a "-- Select --" entry carrying an empty
            ' value. txtPostalCode_TextChanged treats that empty value as "no country chosen".
            ddlCountry.ConnectionString = ConnStr
            ddlCountry.Populate(True, "-- Select --", "")

            ' Relation choices are narrowed by the person's stored sex. For example, sex "M" adds
            ' "WHERE RelSexA<>'F'" and "f" adds "WHERE RelSexA<>'M'". Any other or empty value
            ' leaves every relation setup available.
            Dim sGender As String = getGender() : Dim relRestr As String = ""
            Select Case LCase(sGender)
                Case "m" : relRestr = "WHERE RelSexA<>'F'"
                Case "f" : relRestr = "WHERE RelSexA<>'M'"
            End Select
            ddlRelation.SQLString = "SELECT RelationshipAB,RelLookUpID FROM tblCtcRelationSetUp " & relRestr & " ORDER BY RelationshipAB"
            ddlRelation.ConnectionString = ConnStr
            ddlRelation.Populate(True, "- Select a Relation -", "")

            ' Needs txtLastName and txtFirstName, which LoadParticulars filled above, for the
            ' relationship grid's column header.
            LoadRelation()

            ' A person with no tblCtcMembership row gets the email and required-field validators
            ' switched off, so the record can be saved with those fields blank. PartOk and
            ' DoUpdatePart branch on the same query.
            If ExecSQLScalar("SELECT COUNT(*) FROM tblCtcPersons WHERE PersonID NOT IN (SELECT PersonID FROM tblCtcMembership) AND PersonID = " & PersonID) > 0 Then
                ModuleLog("SELECT COUNT(*) FROM tblCtcPersons WHERE PersonID NOT IN (SELECT PersonID FROM tblCtcMembership) AND PersonID = " & PersonID)
                revEmail2.Enabled = False : revEmail1.Enabled = False : rfv1.Enabled = False : RequiredFieldValidator3.Enabled = False
                RequiredFieldValidator5.Enabled = False : RequiredFieldValidator2.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches the page into edit mode: Save and Cancel appear and the edit hint span is hidden.
    ''' The fields then unlock through editForm(True).
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        btnSave.Visible = True
        btnCancel.Visible = True
        spEditInfo.Attributes("style") = "display:none;"

        editForm(True)
    End Sub

#Region "Part A - Personal Particulars"
    ''' <summary>
    ''' Fills Part A from GetPersonDetails2 and picks list items from the returned codes. It also
    ''' shows either a placeholder image or the person's stored photo thumbnail.
    ''' </summary>
    Private Sub LoadParticulars(ByVal iPersonID As Integer)
        Dim strGender As String = String.Empty
        Dim strBirthdayDD, strBirthdayMM, strLID As String
        Dim strOther1, strOther2, strOther3, strOther4 As String
        strBirthdayDD = String.Empty : strBirthdayMM = String.Empty : strLID = String.Empty
        strOther1 = String.Empty : strOther2 = String.Empty : strOther3 = String.Empty : strOther4 = String.Empty

        ' The photo control's InfoID ties it to the person's info record. Only a value above 0
        ' leads to a photo search below.
        qafImgPhoto.InfoID = GetPersonInfoID(iPersonID)
        'Load Person Contact 
        Dim strTitle As String = ""
        ' The text boxes' Text properties are passed as output arguments, so this one call fills
        ' them in place. The strX locals receive codes that still have to be mapped onto lists,
        ' and Nothing skips outputs this page does not use.
        GetPersonDetails2(iPersonID, strTitle, txtFirstName.Text, txtMiddleName.Text, txtLastName.Text, txtSuffix.Text, txtDisplayName.Text, strGender, strBirthdayDD, _
            strBirthdayMM, txtBirthdayYY.Text, Nothing, strLID, strOther1, strOther2, strOther3, strOther4, txtOtherName.Text, txtNRIC.Text, Nothing, lblError.Text)
        ' LoadRoles later writes its own LID into the same ViewState key, so the role's value wins
        ' when both run.
        ViewState("LID") = NZInt(strLID)
        ' The name comes from user-editable data, so it is HTML-encoded before it goes into the
        ' label.
        lblDisplayName.Text = Server.HtmlEncode(txtDisplayName.Text)

        AssignDDL(strTitle, rblTitle)
        AssignDDL(strGender, rblSex)
        AssignDDL(strBirthdayDD, ddlBirthdayDD)
        AssignDDL(strBirthdayMM, ddlBirthdayMM)

        ' The read-only view shows these text copies of the chosen day and month; editForm swaps
        ' them with the lists when editing.
        txtDay.Text = NZStr(ddlBirthdayDD.SelectedItem.Text)
        txtMonth.Text = NZStr(ddlBirthdayMM.SelectedItem.Text)

        ' The placeholder under the session's skin path stays unless an image file is found for
        ' the person.
        qafImgPhoto.ImageUrl = Session("SkinPath") & "/images/iContact/NoPhoto.gif"
        If qafImgPhoto.InfoID > 0 Then
            ' Looks in the info record for a file tagged "Photo" with one of the comma-separated
            ' image extensions. A positive file id means one was found, and it becomes both the
            ' thumbnail and the file that the next upload replaces.
            qafImgPhoto.AttachmentReplacesFileID = SearchForFileInNugget(qafImgPhoto.InfoID, "Photo", "gif,jpg,jpeg,png,bmp", ",")
            If qafImgPhoto.AttachmentReplacesFileID > 0 Then
                qafImgPhoto.Text = "Click to replace the photo"
                qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
            End If
        End If
    End Sub

#End Region

#Region "Part B - Contact Details"
    ''' <summary>
    ''' Fills Part B from the role's details: the address lines, city, state, postal code, phones
    ''' and emails are written straight into the text boxes, and the country comes back as a string.
    ''' </summary>
    Private Sub LoadRoles(ByVal iPersonID As Integer, Optional ByVal iRoleID As Integer = -1)
        Dim strCountry As String = ""
        Dim strPartnerType, strOrganisation, strLID, strMinistry, strGDAType As String
        strPartnerType = "" : strOrganisation = "" : strLID = "" : strMinistry = "" : strGDAType = ""
        GetRoleDetails2(iRoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, strLID, Nothing, Nothing, _
                     Nothing, txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text, Nothing, txtCity.Text, txtState.Text, strCountry, txtPostalCode.Text, _
                     txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text, Nothing, Nothing, strPartnerType, _
                     strOrganisation, strMinistry, strGDAType, Nothing, Nothing)

        ' Overwrites the LID that LoadParticulars stored.
        ViewState("LID") = NZInt(strLID)

        'To show and populate other data from the PR1 Form
        AssignDDL(strCountry, ddlCountry, True)
        ' txtCountry is the read-only display counterpart of ddlCountry.
        txtCountry.Text = NZStr(strCountry)

        'Populate data retrieved from PR1 to other locations
        If ViewState("Tel") <> "" Then
            ' A phone held in ViewState "Tel" goes into the first empty box in the order Tel1,
            ' Tel2, Mobile, Fax. For example, with Tel1 filled and Tel2 blank it lands in Tel2. If
            ' all four are filled it is not shown.
            If txtTel1.Text = "" Then : txtTel1.Text = ViewState("Tel")
            ElseIf txtTel2.Text = "" Then : txtTel2.Text = ViewState("Tel")
            ElseIf txtMobile.Text = "" Then : txtMobile.Text = ViewState("Tel")
            ElseIf txtFax.Text = "" Then : txtFax.Text = ViewState("Tel")
            End If
        End If
    End Sub

#End Region

#Region "Part C - GD & Allocation"

    ''' <summary>
    ''' On Error sends any failure to EH, which logs it and skips the remaining steps. The page
    ''' still renders with whatever was loaded before the error.
    ''' </summary>
    Private Sub LoadMembership()
        On Error GoTo EH ' use tblCtcMembership as Part of Partic
        ' Reads this person's tblCtcMembership row, using the page's controls.
        dtMembership = PG_GetSelectDataTable(Me.Controls, , "tblCtcMembership", "PersonID=" & PersonID)

        ' Binding and list assignment run only when a membership row exists, so non-members keep
        ' their blank Part C controls.
        If Not dtMembership Is Nothing And dtMembership.Rows.Count > 0 Then
            Page.DataBind()
            Call PG_TryAssignListItems(Me.Controls)
        End If

        '-----------------------------------------------

        Dim IsMinistrySQl As String = "SELECT DISTINCT SUBSTRING(TagName, 10, LEN(TagName) - 8) AS TagName FROM tblCtcRoleTags WHERE (TagName LIKE 'ministry\%') AND (NOT (TagName LIKE '%(%')) ORDER BY TagName"
        Dim dtMinistry As DataTable = Nothing
        ExecSQLDR(IsMinistrySQl, dtMinistry)

        ' A name is added only if its text is not already in the list, so reloading after Cancel
        ' or Save does not duplicate entries.
        For Each dr As DataRow In dtMinistry.Rows
            If ddlMinistryName.Items.FindByText(dr("TagName")) Is Nothing Then ddlMinistryName.Items.Add(dr("TagName"))
        Next

        ' Fills the membership type label directly from tblCtcMembership.
        lblMembType.Text = ExecSQLScalar("SELECT MemberType FROM tblCtcMembership WHERE PersonID=" & SQLQuotes(PersonID, DBType.DBNumeric))

        Exit Sub

' Logs the error number and text with error severity and does not rethrow.
EH:
        ModuleLog("VelsaVel.Membership.aspx.vb Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify)
    End Sub

#End Region

#Region "Part D - Other Details"

    ''' <summary>
    ''' Reads the role's FieldName/FieldData pairs. Each known field goes to its display label and
    ''' also to a hidden field, and UpdateOtherDetails saves the hidden field values back. Unlisted
    ''' field names and "Mission Involvement" are read but not shown. If a field name repeats, the
    ''' last row wins.
    ''' </summary>
    Private Sub LoadOthers()
        Dim isOthersSQL As String = "SELECT * FROM tblCtcRoleData WHERE RoleID=" & Me.pRoleID
        Dim dtOthers As DataTable = Nothing
        ExecSQLDR(isOthersSQL, dtOthers)
        Dim strOther As String = ""

        For Each dr As DataRow In dtOthers.Rows
            strOther = NZStr(dr("FieldData"))
            Select Case NZStr(dr("FieldName"))
                Case "Skills" : lblSkills.Text = strOther : hfSkills.Value = strOther
                Case "Gift" : lblGift.Text = strOther : hfGift.Value = strOther
                Case "Qualifications" : lblQualifications.Text = strOther : hfQual.Value = strOther
                Case "Languages" : lblLanguages.Text = strOther : hfLang.Value = strOther
                Case "School" : txtSchools.Text = strOther
                Case "Mission Involvement"
            End Select
        Next
    End Sub

#End Region

#Region "Part E - Ministry"

    ''' <summary>
    ''' Loads the role's tags that contain "Ministry" into dgTag, with a per-tag CanEdit value from
    ''' fnCtc_CanAccessTagname for the current login. It then shows the add-ministry controls only
    ''' for leaders.
    ''' </summary>
    Private Sub LoadTag()
        ' The TagNameMask lookup picks the query. With the mask on, a label replaces the raw tag
        ' name and SlashPos is the position of "(" in it. Otherwise SlashPos is the position of
        ' "\" in the raw name.
        Dim bNameMask As Boolean = NZBool(ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'"), False)
        Dim sqlTag As String = Nothing
        If bNameMask Then
            ' show new label but do not allow user to post new --> this is done by UI restrictions
            sqlTag = "SELECT CHARINDEX('(',ISNULL(label,RT.TagName)) AS SlashPos, ISNULL(label,RT.TagName) as TagName," & _
                "ISNULL(vwCtcGroupRoles.Tagname,RT.Tagname) as roletag, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & NZInt(GetCurrentLoginID) & ",RT.TagName,2) AS CanEdit, RT.TagName AS FullTagName " & _
            "FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName  LEFT OUTER JOIN " & _
            "vwCtcGroupRoles ON TN.TagName = vwCtcGroupRoles.TagName " & _
            "WHERE RoleID = " & pRoleID & " AND RT.Tagname LIKE '%Ministry%' ORDER BY CHARINDEX('(',ISNULL(Label,RT.TagName)) DESC, TN.DispOrder, ISNULL(Label,RT.TagName)"
        Else
            ' Rows are ordered by SlashPos descending, so tags with a separator come first and
            ' tags without one (SlashPos 0) come last, then by DispOrder and name.
            sqlTag = "SELECT CHARINDEX('\',RT.TagName) AS SlashPos, RT.TagName, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & NZInt(GetCurrentLoginID) & ",RT.TagName,2)  AS CanEdit, RT.TagName AS FullTagName " & _
            "FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName  " & _
            "WHERE RoleID = " & pRoleID & " AND RT.Tagname LIKE '%Ministry%' ORDER BY CHARINDEX('\',RT.TagName) DESC, TN.DispOrder, RT.TagName"
        End If

        ' The row count test guards the Do...Loop While, which runs its body once before testing.
        ' With zero rows, Rows(0) would not exist.
        If ExecSQLDR(sqlTag, dtTag) > 0 Then
            ' if cat(egory) empty insert node "uncategorised"
            Dim curbranch As String = ""
            Dim i As Integer = 0
            Do
                Dim dr As DataRow = dtTag.Rows(i)
                Dim slashPos As Integer = NZInt(dr("SlashPos"))
                If slashPos > 1 Then
                    ' add category to tagname for display purposes
                    dr.BeginEdit()
                    ' Rewrites TagName and then calls AcceptChanges, so the row is marked
                    ' unchanged again.
                    dr("TagName") = NZStr(dr.Item("TagName"))
                    dr.EndEdit()
                    dr.AcceptChanges()
                ElseIf Not curbranch = "" Then
                    ' preceeding record need top node
                    curbranch = ""
                    Dim newdr As DataRow = dtTag.NewRow
                    newdr("TagName") = "Uncatagorised"
                    newdr("SlashPos") = -1
                    newdr("CanEdit") = ""
                    newdr("FullTagName") = ""
                    ' InsertAt pushes the current row from index i to i+1.
                    dtTag.Rows.InsertAt(newdr, i)
                    newdr = Nothing
                    ' The extra step moves past the row that was shifted down, so it is not
                    ' visited twice.
                    i += 1 ' skip inserted record 
                End If
                dr = Nothing
                ' Rows.Count is read on every pass, so inserted rows lengthen the loop.
                i += 1
            Loop While i < dtTag.Rows.Count
        End If

        dgTag.DataSource = dtTag
        dgTag.DataBind()
        ' The grid is hidden when the role has no ministry tags. Column 2 appears only when an LID
        ' query value is present.
        dgTag.Visible = Not dtTag.Rows.Count = 0
        dgTag.Columns(2).Visible = Not String.IsNullOrEmpty(Request.QueryString("LID"))

        ' IsLeader runs a database query on each of these five calls.
        ddlMinistryName.Visible = IsLeader() > 0
        ddlMinistryRole.Visible = IsLeader() > 0
        lblMinName.Visible = IsLeader() > 0
        lblMinRole.Visible = IsLeader() > 0
        hlMinRole.Visible = IsLeader() > 0
    End Sub

#End Region

#Region " Person Form "
    ''' <summary>
    ''' Cancel discards edits by reloading every part from the database. It returns the form to
    ''' read-only and clears the add-detail and ministry pickers and the NRIC error.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        btnSave.Visible = False
        btnCancel.Visible = False
        spEditInfo.Attributes("style") = "display:block;"

        LoadParticulars(PersonID)
        editForm()

        LoadRoles(PersonID, pRoleID)

        loadGroups(PersonID)

        ddlCountry.ConnectionString = ConnStr
        ' Repopulated after LoadRoles, in the same order Page_Load uses.
        ddlCountry.Populate(True, "-- Select --", "")

        LoadMembership()
        LoadTag()
        LoadOthers()

        ResetOtherDetailsControls()
        ResetMinistryControls()

        lblNRICErr.Visible = False
    End Sub

    ''' <summary>
    ''' Edit = False (the default) makes the form read-only. For the day, month and country lists,
    ''' the list and its text-box copy swap visibility rather than only toggling the list.
    ''' </summary>
    Private Sub editForm(Optional ByVal Edit As Boolean = False)
        rblTitle.Enabled = Edit
        txtFirstName.ReadOnly = Not Edit
        txtMiddleName.ReadOnly = Not Edit
        txtLastName.ReadOnly = Not Edit
        txtSuffix.ReadOnly = Not Edit
        txtDisplayName.ReadOnly = Not Edit
        txtOtherName.ReadOnly = Not Edit
        rblSex.Enabled = Edit
        ddlBirthdayDD.Enabled = Edit
        txtDay.Visible = Not Edit
        ddlBirthdayDD.Visible = Edit
        ddlBirthdayMM.Enabled = Edit
        txtMonth.Visible = Not Edit
        ddlBirthdayMM.Visible = Edit

        FamilyACTBPerson.Enabled = Edit
        ddlRelation.Enabled = Edit

        txtBirthdayYY.ReadOnly = Not Edit
        txtAddrP1.ReadOnly = Not Edit
        txtAddrP2.ReadOnly = Not Edit
        txtAddrP3.ReadOnly = Not Edit
        txtAddrP4.ReadOnly = Not Edit
        txtCity.ReadOnly = Not Edit
        txtState.ReadOnly = Not Edit
        ddlCountry.Enabled = Edit
        txtCountry.Visible = Not Edit
        ddlCountry.Visible = Edit
        txtPostalCode.ReadOnly = Not Edit
        txtTel1.ReadOnly = Not Edit
        txtTel2.ReadOnly = Not Edit
        txtFax.ReadOnly = Not Edit
        txtMobile.ReadOnly = Not Edit
        txtEmail1.ReadOnly = Not Edit
        txtEmail2.ReadOnly = Not Edit
        txtSchools.ReadOnly = Not Edit
        ddlLanguage.Enabled = Edit
        ddlProficiency.Enabled = Edit
        txtQualifications.ReadOnly = Not Edit
        ddlGift.Enabled = Edit
        ddlSkills.Enabled = Edit
        ddlMissionInvl.Enabled = Edit

        ' Rules for the shepherd leader picker. With LID it follows Edit. With neither LID nor PID
        ' it is always off. With PID equal to the current person it follows Edit only if that
        ' person is in security group 3. With a PID for someone else it follows Edit.
        If String.IsNullOrEmpty(Request.QueryString("LID")) Then
            If Not String.IsNullOrEmpty(Request.QueryString("PID")) Then
                If Request.QueryString("PID").Equals(GetCurrentPersonID().ToString()) Then

                    If ExecSQLScalar("SELECT COUNT(*) FROM tblCtcPersons P INNER JOIN tblSecGroupPersons SGP ON P.LoginID = SGP.LoginID INNER JOIN tblSecGroups SG ON SGP.SecGroupID = SG.SecGroupID WHERE SG.SecGroupID = 3 AND PersonID = " & GetCurrentPersonID()) > 0 Then
                        ACTBPerson.Enabled = Edit
                    Else : ACTBPerson.Enabled = False
                    End If
                Else : ACTBPerson.Enabled = Edit
                End If
            Else : ACTBPerson.Enabled = False
            End If
        Else : ACTBPerson.Enabled = Edit
        End If

        ' NRIC rules. Contact admins get the box enabled whenever editing. The Finance Staff
        ' exception role, and users editing their own record, can only fill in an empty NRIC; once
        ' it has a value it stays read-only. Anyone else viewing another person's record does not
        ' see the NRIC at all.
        If IsContactAdmin(GetCurrentPersonID) Then
            txtNRIC.Enabled = Edit
        ElseIf ExceptionRole(GetCurrentPersonID) Then
            If String.IsNullOrEmpty(Trim(txtNRIC.Text)) Then
                txtNRIC.ReadOnly = Not Edit
            Else
                txtNRIC.ReadOnly = True
            End If
        Else
            If String.IsNullOrEmpty(Request.QueryString("PID")) Then
                If String.IsNullOrEmpty(Trim(txtNRIC.Text)) Then
                    txtNRIC.ReadOnly = Not Edit
                Else
                    txtNRIC.ReadOnly = True
                End If
            Else
                If Request.QueryString("PID") = GetCurrentPersonID() Then
                    If String.IsNullOrEmpty(Trim(txtNRIC.Text)) Then
                        txtNRIC.ReadOnly = Not Edit
                    Else
                        txtNRIC.ReadOnly = True
                    End If
                Else
                    lblNRIC.Visible = False : txtNRIC.Visible = False
                End If
            End If
        End If

        ddlMinistryName.Enabled = Edit
        ddlMinistryRole.Enabled = Edit
    End Sub

    ''' <summary>
    ''' Only persons with a membership row (count = 0) are checked, which matches the validators
    ''' Page_Load turns off. It stops at the first failure and appends the message to lblError.
    ''' </summary>
    Private Function PartOk() As Boolean
        lblError.Text = ""

        If ExecSQLScalar("SELECT COUNT(*) FROM tblCtcPersons WHERE PersonID NOT IN (SELECT PersonID FROM tblCtcMembership) AND PersonID = " & PersonID) = 0 Then
            ' Title is required. A non-numeric year is rejected unless it is blank or the "Year"
            ' placeholder.
            If rblTitle.SelectedIndex < 0 Then : lblError.Text &= "Please select a title <br>" : Return False
            ElseIf Not IsNumeric(txtBirthdayYY.Text) And (txtBirthdayYY.Text <> "" And txtBirthdayYY.Text <> "Year") Then : lblError.Text &= "Invalid birthday year.<br>" : Return False

            ElseIf IsNumeric(txtBirthdayYY.Text) And (txtBirthdayYY.Text <> "" Or txtBirthdayYY.Text <> "Year") Then
                ' A numeric year must have 4 characters and start with 1 or 2. For example, "1985"
                ' passes, while "985" and "3012" fail.
                If Not (Len(txtBirthdayYY.Text) = 4 And InStr("12", Left(txtBirthdayYY.Text, 1), CompareMethod.Text) > 0 And IsNumeric(txtBirthdayYY.Text)) Then
                    lblError.Text &= "Invalid birthday year.<br>"
                    Return False
                End If

            End If

            If IsNumeric(txtBirthdayYY.Text) Then
                ' A well-formed year after the current one is also rejected. The message names the
                ' person by display name, or by "Last First" when that is blank.
                If NZInt(txtBirthdayYY.Text) > Year(Now) Then
                    lblError.Text &= "WOW! You actually can predict that " & IIf(txtDisplayName.Text = "", Trim(txtLastName.Text & " " & txtFirstName.Text), txtDisplayName.Text) & " is born in Year " & txtBirthdayYY.Text & ".<br>"
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Two save paths. A non-member is written step by step without checks between steps. A member
    ''' must first pass the NRIC check, then each step has to report more than 0 rows before the
    ''' next runs. A failed step leaves the earlier writes in place and the form in edit mode.
    ''' </summary>
    Private Sub DoUpdatePart()
        lblNRICErr.Text = ""

        ' Fallback name in "Last First Middle" form, used only when the display name box is blank.
        ' For example, Tan / Wei / Ming gives "Tan Wei Ming".
        Dim strDisplayName As String = NZStr(txtLastName.Text & IIf(Len(txtFirstName.Text) > 0, " " & txtFirstName.Text, "") & IIf(Len(txtMiddleName.Text) > 0, " " & txtMiddleName.Text, ""), "")
        Dim strCalName As String = NZStr(IIf(Len(txtDisplayName.Text) > 0, txtDisplayName.Text, strDisplayName), "")

        Dim txtNRIC_ As String
        If String.IsNullOrEmpty(txtNRIC.Text) Then
            txtNRIC_ = ""
        Else
            txtNRIC_ = Trim(txtNRIC.Text)
        End If

        Dim strSQL As String
        If ExecSQLScalar("SELECT COUNT(*) FROM tblCtcPersons WHERE PersonID NOT IN (SELECT PersonID FROM tblCtcMembership) AND PersonID = " & PersonID) > 0 Then
            UpdatePersonContact(PersonID, NZStr(rblTitle.SelectedValue, ""), Trim(txtFirstName.Text), _
                                                       Trim(txtMiddleName.Text), Trim(txtLastName.Text), Trim(txtSuffix.Text), _
                                                       Trim(strCalName), rblSex.SelectedValue, ddlBirthdayDD.SelectedValue, _
                                                       ddlBirthdayMM.SelectedValue, Trim(txtBirthdayYY.Text), , , , Trim(txtOtherName.Text), _
                                                       txtNRIC_, , lblError.Text)

            UpdateRoleContact3(pRoleID, "", "", "", _
                              Trim(txtAddrP1.Text), Trim(txtAddrP2.Text), Trim(txtAddrP3.Text), Trim(txtAddrP4.Text), _
                              Nothing, Trim(txtCity.Text), Trim(txtState.Text), _
                              Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), Trim(txtTel1.Text), Trim(txtTel2.Text), _
                              Trim(txtFax.Text), Trim(txtMobile.Text), Trim(txtEmail1.Text), Trim(txtEmail2.Text), , , , lblError.Text)

            ' The membership upsert runs only when at least one of the four dates has a value. An
            ' unset date's text is empty.
            If SalDate.SelectedDate.ToString.Length <= 0 AndAlso Bapdate.SelectedDate.ToString.Length <= 0 _
                AndAlso ServiceDate.SelectedDate.ToString.Length <= 0 AndAlso HolySpiritDate.SelectedDate.ToString.Length <= 0 Then
            Else
                ' Builds an insert-or-update for tblCtcMembership from the page controls, keyed on
                ' PersonID.
                strSQL = PG_GetUpsertPartSQL(Me.Controls, , "tblCtcMembership", "PersonID=" & PersonID, True, , "PersonID", PersonID)
                ExecSQLNonQuery(strSQL)
            End If

            UpdateOtherDetails()
            UpdateMinistry()
            ' The alert is registered before the reloads. The reloads then show what the database
            ' now holds, not what was typed.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "Succ", "<script>alert('Record updated successfully.');</script>")

            LoadParticulars(PersonID)
            LoadMembership()
            LoadTag()
            LoadOthers()

            ResetOtherDetailsControls()
            ResetMinistryControls()

            btnSave.Visible = False
            btnCancel.Visible = False
            spEditInfo.Attributes("style") = "display:block;"

            editForm()
        ElseIf Not ExecSQLScalar("SELECT dbo.fnCtc_CheckSGID (" & SQLQuotes(txtNRIC_, DBType.DBStringN) & ")").Equals("X") Then
            If UpdatePersonContact(PersonID, NZStr(rblTitle.SelectedValue, ""), Trim(txtFirstName.Text), _
                                                       Trim(txtMiddleName.Text), Trim(txtLastName.Text), Trim(txtSuffix.Text), _
                                                       Trim(strCalName), rblSex.SelectedValue, ddlBirthdayDD.SelectedValue, _
                                                       ddlBirthdayMM.SelectedValue, Trim(txtBirthdayYY.Text), , , , Trim(txtOtherName.Text), _
                                                       txtNRIC_, , lblError.Text) > 0 Then
                If UpdateRoleContact3(pRoleID, "", "", "", _
                              Trim(txtAddrP1.Text), Trim(txtAddrP2.Text), Trim(txtAddrP3.Text), Trim(txtAddrP4.Text), _
                              Nothing, Trim(txtCity.Text), Trim(txtState.Text), _
                              Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), Trim(txtTel1.Text), Trim(txtTel2.Text), _
                              Trim(txtFax.Text), Trim(txtMobile.Text), Trim(txtEmail1.Text), Trim(txtEmail2.Text), , , , lblError.Text) > 0 Then
                    strSQL = PG_GetUpsertPartSQL(Me.Controls, , "tblCtcMembership", "PersonID=" & PersonID, True, , "PersonID", PersonID)

                    ' An empty upsert statement ends the chain with nothing more saved.
                    If Len(strSQL) > 0 Then
                        If ExecSQLNonQuery(strSQL) > 0 Then
                            If UpdateOtherDetails() > 0 Then
                                If UpdateMinistry() > 0 Then
                                    ClientScript.RegisterClientScriptBlock(Me.GetType(), "Succ", "<script>alert('Record updated successfully.');</script>")

                                    LoadParticulars(PersonID)
                                    LoadMembership()
                                    LoadTag()
                                    LoadOthers()

                                    ResetOtherDetailsControls()
                                    ResetMinistryControls()

                                    btnSave.Visible = False
                                    btnCancel.Visible = False
                                    spEditInfo.Attributes("style") = "display:block;"

                                    editForm()
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Else
            ' Only this label reports the rejection; the form stays in edit mode with the entered
            ' values.
            lblNRICErr.Text = "Invalid NRIC. Please try again."
            lblNRICErr.ForeColor = System.Drawing.Color.Red
        End If
    End Sub

    ''' <summary>
    ''' PartOk's own checks run first, and the page validators must also pass before anything is
    ''' saved.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If PartOk() Then
            If Page.IsValid Then
                DoUpdatePart()
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' After an upload, the newly saved file becomes the one to replace next time, and its
    ''' thumbnail replaces the current image.
    ''' </summary>
    Private Sub qafImgPhoto_OnFileUploaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafImgPhoto.OnFileUploaded
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID

            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
    End Sub

    ''' <summary>
    ''' When the photo control gets a new InfoID, it is stored on the personal role so the photo can
    ''' be found by GetPersonInfoID later.
    ''' </summary>
    Private Sub qafImgPhoto_OnInfoIDChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafImgPhoto.OnInfoIDChange
        ' In a single-line If, every statement after Then and its colons is conditional, so
        ' ViewState "PRoleID" is written only when a role id had to be derived here.
        If pRoleID = 0 Then pRoleID = GetNextNo("MIN(RoleID)", "tblCtcRoles", "WHERE PersonID = " & PersonID & " AND Organisation IS NULL") - 1 : ViewState("PRoleID") = pRoleID
        ' Only the InfoID argument is supplied; every other optional field is left out.
        UpdatePersonRoleContact2(pRoleID, , , , , , , , , , , , , , , , , , , , , , , , , , , , , , qafImgPhoto.InfoID, lblError.Text)
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID

            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
    End Sub

    ''' <summary>
    ''' Binds the distinct role names from tfCtc_GetMyProfileGroups. Each row then gets a nested
    ''' grid of groups through the two gvGroups handlers. With no rows the grid is not rebound.
    ''' </summary>
    Private Sub loadGroups(ByVal PersonID As Integer)
        Dim strSQL As String = "SELECT DISTINCT RoleName FROM [dbo].[tfCtc_GetMyProfileGroups] (" & PersonID & ")"
        Dim dt As New DataTable
        If ExecSQLDR(strSQL, dt) > 0 Then
            gvGroups.DataSource = dt
            gvGroups.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Lists every tag on the person's personal roles, ordered by name, for the alternative group
    ''' grid.
    ''' </summary>
    Private Sub loadNormalGroups(PersonID As Integer)
        Dim strSQL As String = "SELECT tblCtcRoleTags.TagName FROM tblCtcRoleTags INNER JOIN vwCtcPRoles ON tblCtcRoleTags.RoleID = vwCtcPRoles.RoleID WHERE PersonID=" & SQLQuotes(PersonID, DBType.DBStringN) & " ORDER BY TagName"
        Dim dt As New DataTable
        If ExecSQLDR(strSQL, dt) > 0 Then
            dgNormalGroups.DataSource = dt
            dgNormalGroups.DataBind()
        End If

    End Sub

    ''' <summary>
    ''' RowCreated fires before RowDataBound for each row, and also when rows are rebuilt from
    ''' ViewState on postback. Attaching the nested handler here means it is in place before the
    ''' nested grid binds.
    ''' </summary>
    Private Sub gvGroups_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles gvGroups.RowCreated
        If e.Row.RowType = DataControlRowType.Separator Or _
            e.Row.RowType = DataControlRowType.DataRow Or _
            e.Row.RowType = DataControlRowType.DataRow Then
            AddHandler CType(e.Row.FindControl("dgGroups"), GridView).RowDataBound, AddressOf dgGroups_RowDataBound
        End If
    End Sub

    ''' <summary>
    ''' For each role row, the nested grid is hidden when the role is listed under HideRole. It then
    ''' binds the person's groups in which that role applies, ordered by the group type template's
    ''' DispOrder.
    ''' </summary>
    Private Sub gvGroups_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvGroups.RowDataBound
        If e.Row.RowType = DataControlRowType.Separator Or e.Row.RowType = DataControlRowType.DataRow Then
            Dim dg As GridView = CType(e.Row.FindControl("dgGroups"), GridView)
            Dim RoleName As String = NZStr(e.Row.DataItem("RoleName"), "")
            dg.Visible = ShowRole(RoleName)
            dg.Attributes.Add("style", "margin-bottom:10px;")

            If Len(RoleName) > 0 Then
                Dim strSQL As String = "SELECT tblCtcGroups.GroupID,RoleName," & _
                                            "  tblCtcGroups.GroupType +': '+tblCtcGroups.GroupName as Groups, " & _
                                            " tblCtcGroups.GroupCode, tblCtcGroups.GroupType, tblCtcGroupRoles.RoleName " & _
                                 " FROM tblCtcRoleTags INNER JOIN tblCtcGroupRoles ON tblCtcRoleTags.TagName = tblCtcGroupRoles.TagName " & _
                                 " INNER JOIN tblCtcGroups ON tblCtcGroupRoles.GroupID = tblCtcGroups.GroupID " & _
                                 " INNER JOIN tblCtcGroupTypeTemplate ON tblCtcGroups.GroupType = tblCtcGroupTypeTemplate.GroupType " & _
                                 " INNER JOIN vwCtcPRoles ON vwCtcPRoles.RoleID = tblCtcRoleTags.RoleID " & _
                                 " WHERE PersonID=" & SQLQuotes(PersonID, DBType.DBStringN) & " AND RoleName=" & SQLQuotes(NZStr(RoleName, ""), DBType.DBStringN) & " ORDER BY tblCtcGroupTypeTemplate.DispOrder, tblCtcGroupTypeTemplate.GroupType "
                Dim dt As New DataTable
                If ExecSQLDR(strSQL, dt) > 0 Then
                    ' The header reads, for example, "You are a Leader of the following
                    ' group(s):". Names starting with an upper-case vowel get no article, so
                    ' "Elder" gives "You are Elder of ...".
                    dg.Columns(0).HeaderText = NZStr("You are " & IIf(TakesArticleA(RoleName), "a ", "") & RoleName & " of the following group(s):", "")
                    dg.DataSource = dt
                    dg.DataBind()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each group row's link shows "GroupType: GroupName", then a sub-group count when there is
    ''' one, then any leader label from isGroupLeader. For example, a group with 2 children gets "
    ''' (2 sub-groups)".
    ''' </summary>
    Private Sub dgGroups_RowDataBound(sender As Object, e As GridViewRowEventArgs)
        Select Case e.Row.RowType
            Case DataControlRowType.DataRow, DataControlRowType.Separator
                Dim lnk As IGWebAppSecure.RedirectLinkButton = CType(e.Row.FindControl("rlbtnGroup"), IGWebAppSecure.RedirectLinkButton)
                Dim lnk2 As IGWebAppSecure.RedirectLinkButton = CType(e.Row.FindControl("rlbtnAttendance"), IGWebAppSecure.RedirectLinkButton)
                Dim dg As GridView = CType(e.Row.FindControl("dgGroups"), GridView)
                lnk.Text = NZStr(e.Row.DataItem("Groups"), "") & _
                    IIf(Len(NZStr(getSubGroup(NZInt(e.Row.DataItem("GroupID"), 0)), "")) > 0, " (" & getSubGroup(NZInt(e.Row.DataItem("GroupID"), 0)) & ")", "") & _
                    isGroupLeader(NZStr(e.Row.DataItem("GroupType"), ""), NZStr(e.Row.DataItem("RoleName"), ""))
                ' The group id is appended to the link URLs from the markup; the attendance link
                ' also gets "&bFlag=New".
                lnk.URL &= NZInt(e.Row.DataItem("GroupID"), 0)
                lnk2.URL += NZInt(e.Row.DataItem("GroupID"), 0) & "&bFlag=New"

                ' fnAtt_AttendanceFormVisible, given the row's role and group type, decides
                ' whether the attendance link is shown; a missing result counts as False.
                Dim bEnabled As Boolean = NZBool(ExecSQLScalar("SELECT [dbo].[fnAtt_AttendanceFormVisible](" & SQLQuotes(NZStr(e.Row.DataItem("RoleName"), ""), DBType.DBStringN) & "," & SQLQuotes(NZStr(e.Row.DataItem("GroupType"), ""), DBType.DBStringN) & ")"), False)
                If Not bEnabled Then
                    lnk2.Visible = False
                Else
                    lnk2.Visible = True
                End If

                ' Roles listed under isGroupMember get a plain, non-clickable group link.
                If isGroupMember(NZStr(e.Row.DataItem("RoleName"), "")) = True Then
                    lnk.Redirect = False
                    lnk.Enabled = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Counts tblCtcLookup rows for the role under isGroupMember and turns the count into a Boolean
    ''' with NZBool, defaulting to False.
    ''' </summary>
    Function isGroupMember(ByVal Group As String) As Boolean
        Return NZBool(ExecSQLScalar("SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='isGroupMember' AND LookupKey=" & SQLQuotes(Group, DBType.DBStringN)), False)
    End Function

    ''' <summary>
    ''' Two lookup categories are used. "islGroupLeader", matched on group type and role name in
    ''' Description, decides whether a label is due. "iscGroupLeader", matched on group type,
    ''' supplies the label text. The result is " (label)" or an empty string.
    ''' </summary>
    Function isGroupLeader(ByVal GroupType As String, RoleName As String) As String
        If NZInt(ExecSQLScalar("SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='islGroupLeader' AND LookupKey=" & SQLQuotes(GroupType, DBType.DBStringN) & " AND Description=" & SQLQuotes(RoleName, DBType.DBStringN)), 0) > 0 Then
            Dim strSQL As String = "SELECT Description FROM tblCtcLookup WHERE LookupCat='iscGroupLeader' AND LookupKey=" & SQLQuotes(GroupType, DBType.DBStringN)
            Return " (" & NZStr(ExecSQLScalar(strSQL), "") & ")"
        Else
            Return ""
        End If
    End Function

    Private Function isBelongToArchieveGroup(ByVal GroupID As Integer) As Boolean

    End Function

    ''' <summary>
    ''' Counts the group's direct children. For example, 3 gives "3 sub-groups", 1 gives "1
    ''' sub-group" and 0 gives an empty string.
    ''' </summary>
    Function getSubGroup(ByVal GroupID As Integer) As String
        Dim Children As Integer = NZInt(ExecSQLScalar("SELECT COUNT(ChildGroupID) FROM tblCtcGroupHierarchy WHERE ParentGroupID=" & GroupID), 0)
        If Children > 1 Then
            Return Children & " sub-groups"
        ElseIf Children = 1 Then
            Return Children & " sub-group"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' For an empty input, Left gives "" and InStr with an empty search string returns its start
    ''' position 1, so the result is False. Under binary comparison, a lower-case vowel does not
    ''' match "AEIOU" and gets "a ".
    ''' </summary>
    Private Function TakesArticleA(ByVal Input As String) As Boolean
        Select Case InStr("AEIOU", Left(Input, 1))
            Case Is > 0 : Return False
            Case Else : Return True
        End Select
    End Function

    ''' <summary>
    ''' A role is hidden when any HideRole lookup row names it.
    ''' </summary>
    Private Function ShowRole(ByVal RoleName As String) As Boolean
        Return Not NZBool(ExecSQLScalar("SELECT Count(LookupKey) FROM tblCtcLookup WHERE LookupCat='HideRole' AND LookupKey=" & SQLQuotes(RoleName, DBType.DBStringN)), False)
    End Function

    ''' <summary>
    ''' In VB a string compared with Nothing is treated as "", so the "-- Select --" entry defaults
    ''' the country to "Singapore" before the postal lookup fills the address lines.
    ''' </summary>
    Private Sub txtPostalCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPostalCode.TextChanged
        If ddlCountry.SelectedValue = Nothing Then
            ddlCountry.SelectedValue = "Singapore"
        End If
        GetAddressFromCountryPostalCode(ddlCountry.SelectedValue, _
                                           txtPostalCode.Text, _
                                           txtAddrP1.Text, txtAddrP2.Text, _
                                           txtAddrP3.Text, txtAddrP4.Text, _
                                           )
        txtAddrP2.Focus()
    End Sub

    ''' <summary>
    ''' Sets every add-detail list back to its first entry, so each list must have at least one
    ''' item.
    ''' </summary>
    Private Sub ResetOtherDetailsControls()
        ddlLanguage.SelectedIndex = 0
        ddlProficiency.SelectedIndex = 0
        txtQualifications.Text = ""
        ddlGift.SelectedIndex = 0
        ddlSkills.SelectedIndex = 0
        ddlMissionInvl.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Sets both ministry lists back to their first entry.
    ''' </summary>
    Private Sub ResetMinistryControls()
        ddlMinistryName.SelectedIndex = 0
        ddlMinistryRole.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Only "DELETE" is handled, and upper-casing makes the match case-insensitive. The grid's data
    ''' key gives the tag to delete. The item index is then reused on the cached ViewState table,
    ''' which works because both were built from the same LoadTag result.
    ''' </summary>
    Private Sub dgTag_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dgTag.ItemCommand
        Select Case UCase(e.CommandName)
            Case "DELETE"
            If DeleteRoleTags2(pRoleID, NZStr(Me.dgTag.DataKeys(e.Item.ItemIndex), ""), lblError.Text) > 0 Then
                dtTag = ViewState("dttag")
                dtTag.Rows.RemoveAt(e.Item.ItemIndex)
                dgTag.DataSource = dtTag
                dgTag.DataBind()
            End If

        End Select
    End Sub

    ''' <summary>
    ''' Returns the number of rows deleted, which the caller tests for &gt; 0. strError is not
    ''' written here.
    ''' </summary>
    Private Function DeleteRoleTags2(ByVal RoleID As Integer, ByVal TagName As String, Optional ByRef strError As String = Nothing) As Integer
        Return ExecSQLNonQuery("DELETE FROM tblCtcRoleTags WHERE RoleID=" & RoleID & " AND TagName=" & SQLQuotes(TagName, DBType.DBStringN))
    End Function

    ''' <summary>
    ''' Each non-empty value is saved through spCtc_AddRoleData under the same FieldName that
    ''' LoadOthers reads back. Empty values are skipped, so this never clears a stored field. The
    ''' numbered ModuleLog calls record which step ran last.
    ''' </summary>
    Private Function UpdateOtherDetails() As Integer
        On Error GoTo errorhandling

        If Not String.IsNullOrEmpty(txtSchools.Text) Then
            ExecSQLNonQuery("EXEC spCtc_AddRoleData " & SQLQuotes(pRoleID, DBType.DBNumeric) & ", 'School', " & SQLQuotes(txtSchools.Text, DBType.DBStringN))
        End If
        ModuleLog("1")

        If Not String.IsNullOrEmpty(hfLang.Value) Then
            ExecSQLNonQuery("EXEC spCtc_AddRoleData " & SQLQuotes(pRoleID, DBType.DBNumeric) & ", 'Languages', " & SQLQuotes(hfLang.Value, DBType.DBStringN))
        End If
        ModuleLog("2")

        If Not String.IsNullOrEmpty(hfQual.Value) Then
            ExecSQLNonQuery("EXEC spCtc_AddRoleData " & SQLQuotes(pRoleID, DBType.DBNumeric) & ", 'Qualifications', " & SQLQuotes(hfQual.Value, DBType.DBStringN))
        End If
        ModuleLog("3")

        If Not String.IsNullOrEmpty(hfGift.Value) Then
            ExecSQLNonQuery("EXEC spCtc_AddRoleData " & SQLQuotes(pRoleID, DBType.DBNumeric) & ", 'Gift', " & SQLQuotes(hfGift.Value, DBType.DBStringN))
        End If
        ModuleLog("4")

        If Not String.IsNullOrEmpty(hfSkills.Value) Then
            ExecSQLNonQuery("EXEC spCtc_AddRoleData " & SQLQuotes(pRoleID, DBType.DBNumeric) & ", 'Skills', " & SQLQuotes(hfSkills.Value, DBType.DBStringN))
        End If
        ModuleLog("5")

        If Not String.IsNullOrEmpty(ddlMissionInvl.SelectedValue) Then
            ExecSQLNonQuery("EXEC spCtc_AddRoleData " & SQLQuotes(pRoleID, DBType.DBNumeric) & ", 'Mission Involvement', " & SQLQuotes(ddlMissionInvl.SelectedValue, DBType.DBStringN))
        End If
        ModuleLog("6")

        'shepherd leader only visible for Leaders
        'store in rolegeneric info
        If Not String.IsNullOrEmpty(ACTBPerson.Text) Then
            ExecSQLNonQuery("EXEC spCtc_AddRoleData " & SQLQuotes(pRoleID, DBType.DBNumeric) & ", 'Shepherd Leader', " & SQLQuotes(ACTBPerson.Text, DBType.DBStringN))
            ACTBPerson.RoleID = -1 'ClearControl ACTBPerson only, leave lblError untouched
        End If
        ModuleLog("7")

        Return 1

' Any error ends up here after any earlier steps have been saved, and the 0 return stops
' DoUpdatePart's chain on the member path.
errorhandling:
        ModuleLog("VelsaVel.MyProfile_HOPE.aspx.vb UpdateOtherDetails Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify)
        lblError.Text &= "Error saving other details.<br>"
        Return 0
    End Function

    ''' <summary>
    ''' Builds the tag "MINISTRY\Name" plus an optional "(Role)". For example, Youth with Leader
    ''' gives "MINISTRY\Youth(Leader)". LoadMembership's name list skips tags with "(" and strips
    ''' the prefix. Nothing is written when no ministry name is chosen.
    ''' </summary>
    Private Function UpdateMinistry() As Integer
        On Error GoTo errorhandling

        If Not String.IsNullOrEmpty(ddlMinistryName.SelectedValue) Then

            Dim MinTag As String = "MINISTRY\" & ddlMinistryName.SelectedValue
            Dim RoleID As Integer = 0

            If Not String.IsNullOrEmpty(ddlMinistryRole.SelectedValue) Then
                MinTag &= "(" & ddlMinistryRole.SelectedValue & ")"
            End If

            ' With LID, the third procedure argument is the RoleID joined from that person's
            ' tblCtcRoleGDA row; otherwise it is the profile's own role.
            If Not String.IsNullOrEmpty(Request.QueryString("LID")) Then
                RoleID = ExecSQLScalar("SELECT RoleID FROM tblCtcPersons P INNER JOIN tblCtcRoleGDA GDA on P.PersonID = GDA.PersonID where P.PersonID=" & SQLQuotes(Request.QueryString("LID"), DBType.DBNumeric))
            Else
                RoleID = pRoleID
            End If

            ExecSQLNonQuery("EXEC spCtc_AddMinistry " & SQLQuotes(pRoleID, DBType.DBNumeric) & ", " & SQLQuotes(MinTag, DBType.DBStringN) & ", " & SQLQuotes(RoleID, DBType.DBNumeric))

        End If

        ViewState("dttag") = dtTag
        Return 1

' Logs the error, adds a message to lblError and returns 0, which stops the member save chain.
errorhandling:
        ModuleLog("VelsaVel.MyProfile_HOPE.aspx.vb UpdateMinistry Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify)
        lblError.Text &= "Error saving ministry.<br>"
        Return 0
    End Function

    ''' <summary>
    ''' The LID query value, when present, replaces the profile person. The count is of GDA-linked
    ''' personal roles whose ConsolidatedBitMask has the 4 bit set. For example, mask 6 counts (6
    ''' And 4 = 4) and mask 3 does not.
    ''' </summary>
    Private Function IsLeader() As Integer
        Dim PersonID As Integer
        If Not String.IsNullOrEmpty(Request.QueryString("LID")) Then
            PersonID = Request.QueryString("LID")
        Else
            PersonID = Me.PersonID
        End If

        Return NZInt(ExecSQLScalar("select COUNT(*) from vwCtcPRoles PR inner Join tblCtcRoleGDA GDA on PR.PersonID = GDA.PersonID WHERE ConsolidatedBitMask & 4 = 4 AND PR.PersonID =" & PersonID), 0)
    End Function

    Private Function getGender() As String
        ' Returns the stored Sex value; Page_Load lower-cases it to narrow the relation list.
        Return NZStr(ExecSQLScalar("SELECT Sex FROM tblCtcPersons WHERE PersonID=" & PersonID))
    End Function

    ''' <summary>
    ''' Loads the relationships in which this role is RoleID_B, with role A's name and title. They
    ''' are ordered by the lowest RelationshipLevel of each relation key, then by key, then by name.
    ''' </summary>
    Private Sub LoadRelation()
        Dim strSQL As String = " SELECT tblCtcRelationships.RoleID_B, tblCtcRelationships.RoleID_A, tblCtcRelationships.LinkID, vwCtcPRoles.DisplayName, vwCtcPRoles.Title, tblCtcRelationships.RelKeyAB " & _
                "   FROM tblCtcRelationships LEFT OUTER JOIN vwCtcPRoles ON tblCtcRelationships.RoleID_A = vwCtcPRoles.RoleID " & _
                " LEFT OUTER JOIN (SELECT RelKeyAB,MIN(RelationshipLevel) as RelLevel FROM tblCtcRelationSetUp GROUP BY RelKeyAB) MyRelationLevel " & _
                " ON tblCtcRelationships.RelKeyAB =  MyRelationLevel.RelKeyAB " & _
                " WHERE tblCtcRelationships.RoleID_B =" & pRoleID & " " & _
                "ORDER BY MyRelationLevel.RelLevel,MyRelationLevel.RelKeyAB,vwCtcPRoles.DisplayName "
        Dim dt As DataTable = Nothing

        ' The header reads "Last First's", with the name HTML-encoded.
        dgRelationship.Columns(2).HeaderText = Server.HtmlEncode(txtLastName.Text & " " & txtFirstName.Text) & "'s"

        If ExecSQLDR(strSQL, dt) > 0 Then
            dgRelationship.DataSource = dt
            dgRelationship.DataBind()
        Else
            ' An empty string enumerates no characters, so binding it leaves the grid with no
            ' rows.
            dgRelationship.DataSource = ""
            dgRelationship.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' The relation text is split at its "/". For example, "Father/Son" shows "&lt;this person&gt;
    ''' Father of &lt;picked person&gt;" and, on the next line, "&lt;picked person&gt; Son of
    ''' &lt;this person&gt;". Both names are HTML-encoded.
    ''' </summary>
    Private Sub FamilyACTBPerson_OnChange(Sender As Object, E As EventArgs) Handles FamilyACTBPerson.OnChange
        If ddlRelation.SelectedIndex > 0 Then
            RelationInfo.Attributes("style") = "DISPLAY: block;"
            Dim RelationA, RelationB As String
            Dim temp As String = ddlRelation.SelectedItem.Text
            Dim pos As Integer = temp.IndexOf("/")
            RelationA = Left(temp, pos) : RelationB = temp.Substring(pos + 1)
            Relation.InnerHtml = Server.HtmlEncode(txtLastName.Text & " " & txtFirstName.Text) & " <B>" & RelationA & "</B> of " & Server.HtmlEncode(FamilyACTBPerson.Text) & " <BR>" & Server.HtmlEncode(FamilyACTBPerson.Text) & " <B>" & RelationB & "</B> of " & Server.HtmlEncode(txtLastName.Text & " " & txtFirstName.Text)
        Else
            RelationInfo.Attributes("style") = "DISPLAY: none;"
        End If
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' Saving happens only after CheckRelation passes; its messages are appended to lblError.
        If CheckRelation(FamilyACTBPerson.RoleID, NZInt(ddlRelation.SelectedValue), lblError.Text) Then
            SaveRelation(FamilyACTBPerson.RoleID, CInt(ddlRelation.SelectedValue), lblError.Text)
        End If
    End Sub

    ''' <summary>
    ''' Needs a picked person and relation. The picked role is mapped to that person's first role
    ''' with no organisation, since relationships link personal roles. The check fails when more
    ''' than one link already joins the two roles in either direction, or when the role would link
    ''' to itself.
    ''' </summary>
    Private Function CheckRelation(ByVal RoleID As Integer, ByVal RelationID As Integer, ByRef strError As String) As Boolean
        If RoleID <= 0 Then : strError &= "<BR> Person Required" : Return False
        ElseIf RelationID <= 0 Then : strError &= "<BR> Relation Required" : Return False
        End If

        Dim ExistingRelations, NewRoleID_A, NewRoleID_B As Integer

        NewRoleID_B = NZInt(ExecSQLScalar("SELECT TOP 1 RoleID FROM tblCtcRoles WHERE PersonID = " & GetPersonID(RoleID) & " AND LEN(ISNULL(Organisation,'')) = 0 ORDER BY RoleID"))
        NewRoleID_A = pRoleID

        ExistingRelations = ExecSQLScalar("SELECT  Count(*) FROM tblCtcRelationships WHERE (RoleID_A=" & SQLQuotes(NewRoleID_A, DBType.DBStringN) & " AND RoleID_B=" & SQLQuotes(NewRoleID_B, DBType.DBStringN) & ") OR (RoleID_B=" & SQLQuotes(NewRoleID_A, DBType.DBStringN) & " AND RoleID_A=" & SQLQuotes(NewRoleID_B, DBType.DBStringN) & ")")

        If ExistingRelations > 1 Then : strError &= "<BR> Relationship Exist" : Return False
        ElseIf NewRoleID_A = NewRoleID_B Then : strError &= "<BR> You cannot create relationship to your self" : Return False
        End If
        Return True
    End Function

    Private Sub SaveRelation(ByVal RoleID As Integer, ByVal RelLookUpID As Integer, Optional ByRef strError As String = Nothing)
        Dim NewRoleID_A, NewRoleID_B As Integer

        ' Same mapping as CheckRelation, so the saved pair is the pair that was checked.
        NewRoleID_B = NZInt(ExecSQLScalar("SELECT TOP 1 RoleID FROM tblCtcRoles WHERE PersonID = " & GetPersonID(RoleID) & " AND LEN(ISNULL(Organisation,'')) = 0 ORDER BY RoleID"))
        NewRoleID_A = pRoleID

        ' On success the grid is reloaded and the picker is cleared by setting its RoleID to -1.
        If NZInt(RelationshipAdd(NewRoleID_A, NewRoleID_B, RelLookUpID, , , strError)) > 0 Then
            LoadRelation()
            FamilyACTBPerson.RoleID = -1
        End If
    End Sub

    Private Sub dgRelationship_DeleteCommand(source As Object, e As DataGridCommandEventArgs) Handles dgRelationship.DeleteCommand
        Dim strLID As String
        ' The first cell's text is the relationship link id passed to RelationshipRemove.
        strLID = e.Item.Cells(0).Text
        If NZInt(RelationshipRemove(strLID, lblError.Text)) > 0 Then
            LoadRelation()
        End If
    End Sub

    Private Sub dgRelationship_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgRelationship.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim lnkRoleID As LinkButton, ctrlbtn As Object
                lnkRoleID = CType(e.Item.Cells(1).FindControl("lnkRoleID"), LinkButton)

                If Not lnkRoleID Is Nothing Then
                    ' The popup opens ContactViewer for the person behind the row's role. "-" is
                    ' removed from the role id in the window name, and the trailing return false
                    ' stops the link from posting back.
                    lnkRoleID.Attributes.Add("onclick", _
                            JSPopupWindowCall("../iContact/Contacts/ContactViewer.htm?PID=" & _
                              GetPersonID(CInt(lnkRoleID.CommandArgument)), "View2" & Replace(lnkRoleID.CommandArgument, "-", ""), _
                                850, 600, True, True, True, True) & "; return false")

                    ' Each data row shows its delete button.
                    ctrlbtn = e.Item.FindControl("btnDelete")
                    CType(ctrlbtn, LinkButton).Visible = True

                End If
        End Select
    End Sub

    Friend Function IsContactAdmin(PID As Integer) As Boolean
        ' SELECT TOP 1 1 returns 1 when any of the person's roles has a tag listed under
        ' CtcAdminRoleTags, and no row otherwise, which NZInt turns into a non-1 value and so
        ' False.
        Return NZInt(ExecSQLScalarCustom("SELECT TOP 1 1 FROM tblCtcRoles R INNER JOIN tblCtcRoleTags RT ON R.RoleID=RT.RoleID INNER JOIN tblCtcLookup CL ON RT.TagName=CL.LookupKey AND CL.LookupCat='CtcAdminRoleTags' WHERE R.PersonID=" & PID, ConnStr)) <> 0
    End Function

    Friend Function ExceptionRole(PID As Integer) As Boolean
        ' Same pattern as IsContactAdmin. It is True when a personal role carries a tag mapped to
        ' the group role "Finance Staff".
        Return NZInt(ExecSQLScalarCustom("SELECT TOP 1 1 FROM vwCtcPRoles PR INNER JOIN tblCtcRoleTags RT ON PR.RoleID=RT.RoleID INNER JOIN tblCtcGroupRoles GR ON RT.TagName=GR.TagName WHERE GR.RoleName IN ('Finance Staff') AND PR.PersonID =" & PID, ConnStr)) <> 0
    End Function

End Class
