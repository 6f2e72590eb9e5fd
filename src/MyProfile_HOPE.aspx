<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="MyProfile_HOPE.aspx.vb" Inherits="VelsaVel.MyProfile_HOPE" %>

<!DOCTYPE html>
<html>
<head>
    <title>My Profile</title>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <h3><asp:Label ID="lblDisplayName" runat="server" /></h3>
        <%-- The photo: shows qafImgPhoto.ImageUrl and takes an upload (stored as the person's Photo file). --%>
        <p><ikb:QuickAttachFile ID="qafImgPhoto" runat="server" /></p>
        <p><asp:Label ID="lblError" runat="server" /></p>
        <asp:ValidationSummary ID="vsThisPage" runat="server" />
        <span id="spEditInfo" runat="server" style="display:block;">
            <%-- The skin's edit image is not shipped. --%>
            <asp:Image ID="imgEdit" runat="server" AlternateText="" Visible="false" />
            <asp:Button ID="btnEdit" runat="server" Text="Edit" CausesValidation="false" />
        </span>

        <h4>Particulars</h4>
        <table>
            <tr>
                <td>Title</td>
                <td><asp:RadioButtonList ID="rblTitle" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow" /></td>
            </tr>
            <tr>
                <td>Last Name
                    <asp:RequiredFieldValidator ID="RequiredFieldValidator5" runat="server" ControlToValidate="txtLastName"
                        ErrorMessage="Please enter the last name." Text="*" />
                </td>
                <td><asp:TextBox ID="txtLastName" runat="server" MaxLength="50" /></td>
            </tr>
            <tr>
                <td>First Name
                    <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="txtFirstName"
                        ErrorMessage="Please enter the first name." Text="*" />
                </td>
                <td><asp:TextBox ID="txtFirstName" runat="server" MaxLength="50" /></td>
            </tr>
            <tr>
                <td>Middle Name</td>
                <td><asp:TextBox ID="txtMiddleName" runat="server" MaxLength="50" /></td>
            </tr>
            <tr>
                <td>Other Name</td>
                <td><asp:TextBox ID="txtOtherName" runat="server" MaxLength="50" /></td>
            </tr>
            <tr>
                <td>Suffix</td>
                <td><asp:TextBox ID="txtSuffix" runat="server" MaxLength="20" /></td>
            </tr>
            <tr>
                <td>Display Name</td>
                <td><asp:TextBox ID="txtDisplayName" runat="server" MaxLength="100" /></td>
            </tr>
            <tr>
                <td>Sex</td>
                <td>
                    <asp:RadioButtonList ID="rblSex" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
                        <asp:ListItem Value="M">Male</asp:ListItem>
                        <asp:ListItem Value="F">Female</asp:ListItem>
                    </asp:RadioButtonList>
                </td>
            </tr>
            <tr>
                <td>Birthday</td>
                <td>
                    <asp:DropDownList ID="ddlBirthdayDD" runat="server">
                        <asp:ListItem Value=""></asp:ListItem>
                        <asp:ListItem Value="1">1</asp:ListItem>
                        <asp:ListItem Value="2">2</asp:ListItem>
                        <asp:ListItem Value="3">3</asp:ListItem>
                        <asp:ListItem Value="4">4</asp:ListItem>
                        <asp:ListItem Value="5">5</asp:ListItem>
                        <asp:ListItem Value="6">6</asp:ListItem>
                        <asp:ListItem Value="7">7</asp:ListItem>
                        <asp:ListItem Value="8">8</asp:ListItem>
                        <asp:ListItem Value="9">9</asp:ListItem>
                        <asp:ListItem Value="10">10</asp:ListItem>
                        <asp:ListItem Value="11">11</asp:ListItem>
                        <asp:ListItem Value="12">12</asp:ListItem>
                        <asp:ListItem Value="13">13</asp:ListItem>
                        <asp:ListItem Value="14">14</asp:ListItem>
                        <asp:ListItem Value="15">15</asp:ListItem>
                        <asp:ListItem Value="16">16</asp:ListItem>
                        <asp:ListItem Value="17">17</asp:ListItem>
                        <asp:ListItem Value="18">18</asp:ListItem>
                        <asp:ListItem Value="19">19</asp:ListItem>
                        <asp:ListItem Value="20">20</asp:ListItem>
                        <asp:ListItem Value="21">21</asp:ListItem>
                        <asp:ListItem Value="22">22</asp:ListItem>
                        <asp:ListItem Value="23">23</asp:ListItem>
                        <asp:ListItem Value="24">24</asp:ListItem>
                        <asp:ListItem Value="25">25</asp:ListItem>
                        <asp:ListItem Value="26">26</asp:ListItem>
                        <asp:ListItem Value="27">27</asp:ListItem>
                        <asp:ListItem Value="28">28</asp:ListItem>
                        <asp:ListItem Value="29">29</asp:ListItem>
                        <asp:ListItem Value="30">30</asp:ListItem>
                        <asp:ListItem Value="31">31</asp:ListItem>
                    </asp:DropDownList>
                    <asp:TextBox ID="txtDay" runat="server" ReadOnly="true" Columns="3" />
                    <asp:DropDownList ID="ddlBirthdayMM" runat="server">
                        <asp:ListItem Value=""></asp:ListItem>
                        <asp:ListItem Value="1">Jan</asp:ListItem>
                        <asp:ListItem Value="2">Feb</asp:ListItem>
                        <asp:ListItem Value="3">Mar</asp:ListItem>
                        <asp:ListItem Value="4">Apr</asp:ListItem>
                        <asp:ListItem Value="5">May</asp:ListItem>
                        <asp:ListItem Value="6">Jun</asp:ListItem>
                        <asp:ListItem Value="7">Jul</asp:ListItem>
                        <asp:ListItem Value="8">Aug</asp:ListItem>
                        <asp:ListItem Value="9">Sep</asp:ListItem>
                        <asp:ListItem Value="10">Oct</asp:ListItem>
                        <asp:ListItem Value="11">Nov</asp:ListItem>
                        <asp:ListItem Value="12">Dec</asp:ListItem>
                    </asp:DropDownList>
                    <asp:TextBox ID="txtMonth" runat="server" ReadOnly="true" Columns="4" />
                    <asp:TextBox ID="txtBirthdayYY" runat="server" MaxLength="4" Columns="5" />
                    <asp:Label ID="lblAge" runat="server" />
                </td>
            </tr>
            <tr>
                <td><asp:Label ID="lblNRIC" runat="server" Text="NRIC / FIN" /></td>
                <td>
                    <asp:TextBox ID="txtNRIC" runat="server" MaxLength="20" />
                    <asp:Label ID="lblNRICErr" runat="server" />
                </td>
            </tr>
        </table>

        <h4>Contact Details</h4>
        <table>
            <tr>
                <td>Postal Code</td>
                <%-- Changing the postal code posts back; its TextChanged handler fills the address. --%>
                <td><asp:TextBox ID="txtPostalCode" runat="server" AutoPostBack="true" MaxLength="10" /></td>
            </tr>
            <tr>
                <td>Country</td>
                <td>
                    <ictl:iDropDownList ID="ddlCountry" runat="server"
                        SQLString="SELECT Description FROM tblCtcLookup WHERE LookupCat='Countries' ORDER BY Description" />
                    <asp:TextBox ID="txtCountry" runat="server" ReadOnly="true" />
                </td>
            </tr>
            <tr>
                <td>House / Block No.
                    <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="txtAddrP1"
                        ErrorMessage="Please enter the address." Text="*" />
                </td>
                <td><asp:TextBox ID="txtAddrP1" runat="server" /></td>
            </tr>
            <tr>
                <td>Unit No.</td>
                <td><asp:TextBox ID="txtAddrP2" runat="server" /></td>
            </tr>
            <tr>
                <td>City</td>
                <td><asp:TextBox ID="txtCity" runat="server" /></td>
            </tr>
            <tr>
                <td>Street</td>
                <td><asp:TextBox ID="txtAddrP3" runat="server" /></td>
            </tr>
            <tr>
                <td>State</td>
                <td><asp:TextBox ID="txtState" runat="server" /></td>
            </tr>
            <tr>
                <td>Building</td>
                <td><asp:TextBox ID="txtAddrP4" runat="server" /></td>
            </tr>
            <tr>
                <td>Tel 1</td>
                <td><asp:TextBox ID="txtTel1" runat="server" MaxLength="20" /></td>
            </tr>
            <tr>
                <td>Mobile</td>
                <td><asp:TextBox ID="txtMobile" runat="server" MaxLength="20" /></td>
            </tr>
            <tr>
                <td>Tel 2</td>
                <td><asp:TextBox ID="txtTel2" runat="server" MaxLength="20" /></td>
            </tr>
            <tr>
                <td>Fax</td>
                <td><asp:TextBox ID="txtFax" runat="server" MaxLength="20" /></td>
            </tr>
            <tr>
                <td>Email 1
                    <asp:RegularExpressionValidator ID="revEmail1" runat="server" ControlToValidate="txtEmail1"
                        ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"
                        ErrorMessage="Email 1 is not a valid e-mail address." Text="*" />
                    <asp:RequiredFieldValidator ID="rfv1" runat="server" ControlToValidate="txtEmail1"
                        ErrorMessage="Please enter Email 1." Text="*" />
                </td>
                <td><asp:TextBox ID="txtEmail1" runat="server" MaxLength="100" /></td>
            </tr>
            <tr>
                <td>Email 2
                    <asp:RegularExpressionValidator ID="revEmail2" runat="server" ControlToValidate="txtEmail2"
                        ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*"
                        ErrorMessage="Email 2 is not a valid e-mail address." Text="*" />
                </td>
                <td><asp:TextBox ID="txtEmail2" runat="server" MaxLength="100" /></td>
            </tr>
        </table>

        <h4>Family</h4>
        <%-- Pick a person and a relation, then Add (the person picker reads "Name (RoleID)"). --%>
        <table>
            <tr>
                <td>Person</td>
                <td><ictc:iContactPickerACTB ID="FamilyACTBPerson" runat="server" /></td>
            </tr>
            <tr>
                <td>Relation</td>
                <td>
                    <ictl:iDropDownList ID="ddlRelation" runat="server" />
                    <asp:Button ID="btnAdd" runat="server" Text="Add" CausesValidation="false" />
                </td>
            </tr>
        </table>
        <div id="RelationInfo" runat="server" style="display:none;">
            <span id="Relation" runat="server"></span>
        </div>
        <%-- Cell 0 the LinkID (read by the delete), cell 1 the related person (CommandArgument: that person's
             role), column 2 the relationship (its header is set by the code), then the delete link. --%>
        <asp:DataGrid ID="dgRelationship" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundColumn DataField="LinkID" HeaderText="Link" />
                <asp:TemplateColumn HeaderText="Name">
                    <ItemTemplate>
                        <asp:LinkButton ID="lnkRoleID" runat="server" CausesValidation="false"
                            CommandArgument='<%# Eval("RoleID_A") %>' Text='<%# Server.HtmlEncode(Convert.ToString(Eval("DisplayName"))) %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="RelKeyAB" HeaderText="Relationship" />
                <asp:TemplateColumn>
                    <ItemTemplate>
                        <asp:LinkButton ID="btnDelete" runat="server" CommandName="Delete" Text="Delete"
                            CausesValidation="false" Visible="false" />
                    </ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>

        <h4>Other Details</h4>
        <%-- hfLang, hfQual, hfGift and hfSkills hold what Save stores for those details: the stored value (shown
             in the label) followed by what is chosen or typed now; the script at the end of the page sets them. --%>
        <table>
            <tr>
                <td>School</td>
                <td><asp:TextBox ID="txtSchools" runat="server" /></td>
            </tr>
            <tr>
                <td>Languages</td>
                <td>
                    <asp:Label ID="lblLanguages" runat="server" /><br />
                    <asp:DropDownList ID="ddlLanguage" runat="server" onchange="vvLanguage();">
                        <asp:ListItem Value=""></asp:ListItem>
                        <asp:ListItem>English</asp:ListItem>
                        <asp:ListItem>Mandarin</asp:ListItem>
                        <asp:ListItem>Malay</asp:ListItem>
                        <asp:ListItem>Tamil</asp:ListItem>
                        <asp:ListItem>Cantonese</asp:ListItem>
                        <asp:ListItem>Hokkien</asp:ListItem>
                        <asp:ListItem>Teochew</asp:ListItem>
                        <asp:ListItem>Hakka</asp:ListItem>
                        <asp:ListItem>Japanese</asp:ListItem>
                        <asp:ListItem>Korean</asp:ListItem>
                        <asp:ListItem>French</asp:ListItem>
                        <asp:ListItem>German</asp:ListItem>
                        <asp:ListItem>Spanish</asp:ListItem>
                    </asp:DropDownList>
                    <asp:DropDownList ID="ddlProficiency" runat="server" onchange="vvLanguage();">
                        <asp:ListItem Value=""></asp:ListItem>
                        <asp:ListItem>Basic</asp:ListItem>
                        <asp:ListItem>Conversational</asp:ListItem>
                        <asp:ListItem>Fluent</asp:ListItem>
                    </asp:DropDownList>
                    <asp:HiddenField ID="hfLang" runat="server" />
                </td>
            </tr>
            <tr>
                <td>Qualifications</td>
                <td>
                    <asp:Label ID="lblQualifications" runat="server" /><br />
                    <asp:TextBox ID="txtQualifications" runat="server"
                        onchange="vvSetDetail('hfQual', 'lblQualifications', this.value);" />
                    <asp:HiddenField ID="hfQual" runat="server" />
                </td>
            </tr>
            <tr>
                <td>Spiritual Gift</td>
                <td>
                    <asp:Label ID="lblGift" runat="server" /><br />
                    <asp:DropDownList ID="ddlGift" runat="server"
                        onchange="vvSetDetail('hfGift', 'lblGift', vvChosen('ddlGift'));">
                        <asp:ListItem Value=""></asp:ListItem>
                        <asp:ListItem>Administration</asp:ListItem>
                        <asp:ListItem>Encouragement</asp:ListItem>
                        <asp:ListItem>Evangelism</asp:ListItem>
                        <asp:ListItem>Giving</asp:ListItem>
                        <asp:ListItem>Helps</asp:ListItem>
                        <asp:ListItem>Hospitality</asp:ListItem>
                        <asp:ListItem>Intercession</asp:ListItem>
                        <asp:ListItem>Leadership</asp:ListItem>
                        <asp:ListItem>Mercy</asp:ListItem>
                        <asp:ListItem>Pastoring</asp:ListItem>
                        <asp:ListItem>Teaching</asp:ListItem>
                        <asp:ListItem>Wisdom</asp:ListItem>
                    </asp:DropDownList>
                    <asp:HiddenField ID="hfGift" runat="server" />
                </td>
            </tr>
            <tr>
                <td>Skills</td>
                <td>
                    <asp:Label ID="lblSkills" runat="server" /><br />
                    <asp:DropDownList ID="ddlSkills" runat="server"
                        onchange="vvSetDetail('hfSkills', 'lblSkills', vvChosen('ddlSkills'));">
                        <asp:ListItem Value=""></asp:ListItem>
                        <asp:ListItem>Accounting</asp:ListItem>
                        <asp:ListItem>Audio / Video</asp:ListItem>
                        <asp:ListItem>Computing</asp:ListItem>
                        <asp:ListItem>Cooking</asp:ListItem>
                        <asp:ListItem>Counselling</asp:ListItem>
                        <asp:ListItem>Design</asp:ListItem>
                        <asp:ListItem>Music</asp:ListItem>
                        <asp:ListItem>Photography</asp:ListItem>
                        <asp:ListItem>Teaching</asp:ListItem>
                        <asp:ListItem>Translation</asp:ListItem>
                        <asp:ListItem>Writing</asp:ListItem>
                    </asp:DropDownList>
                    <asp:HiddenField ID="hfSkills" runat="server" />
                </td>
            </tr>
            <tr>
                <td>Mission Involvement</td>
                <td>
                    <asp:DropDownList ID="ddlMissionInvl" runat="server">
                        <asp:ListItem Value=""></asp:ListItem>
                        <asp:ListItem>Prayer</asp:ListItem>
                        <asp:ListItem>Giving</asp:ListItem>
                        <asp:ListItem>Short-term trips</asp:ListItem>
                        <asp:ListItem>Long-term mission</asp:ListItem>
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td>Shepherd Leader</td>
                <td><ictc:iContactPickerACTB ID="ACTBPerson" runat="server" /></td>
            </tr>
        </table>

        <h4>Ministry</h4>
        <%-- DataKeyField: the full tag name, which the delete command (column 2, shown with ?LID=) removes. --%>
        <asp:DataGrid ID="dgTag" runat="server" AutoGenerateColumns="false" DataKeyField="FullTagName">
            <Columns>
                <asp:BoundColumn DataField="TagName" HeaderText="Ministry" />
                <asp:BoundColumn DataField="ModifiedDate" HeaderText="Since" DataFormatString="{0:d MMM yyyy}" />
                <asp:ButtonColumn CommandName="Delete" Text="Delete" CausesValidation="false" />
            </Columns>
        </asp:DataGrid>
        <p>
            <asp:Label ID="lblMinName" runat="server" Text="Ministry" />
            <asp:DropDownList ID="ddlMinistryName" runat="server">
                <asp:ListItem Value=""></asp:ListItem>
            </asp:DropDownList>
            <asp:Label ID="lblMinRole" runat="server" Text="Role" />
            <asp:DropDownList ID="ddlMinistryRole" runat="server">
                <asp:ListItem Value=""></asp:ListItem>
                <asp:ListItem>Leader</asp:ListItem>
                <asp:ListItem>Member</asp:ListItem>
            </asp:DropDownList>
            <asp:HyperLink ID="hlMinRole" runat="server" Text="Ministry roles" />
        </p>

        <h4>Membership</h4>
        <%-- The date pickers' IDs are tblCtcMembership's columns: modData's PG_ helpers load and save them. --%>
        <table>
            <tr>
                <td>Member Type</td>
                <td><asp:Label ID="lblMembType" runat="server" /></td>
            </tr>
            <tr>
                <td>Salvation Date</td>
                <td><telerik:RadDatePicker ID="SalDate" runat="server" /></td>
            </tr>
            <tr>
                <td>Baptism Date</td>
                <td><telerik:RadDatePicker ID="Bapdate" runat="server" /></td>
            </tr>
            <tr>
                <td>Service Date</td>
                <td><telerik:RadDatePicker ID="ServiceDate" runat="server" /></td>
            </tr>
            <tr>
                <td>Holy Spirit Baptism Date</td>
                <td><telerik:RadDatePicker ID="HolySpiritDate" runat="server" /></td>
            </tr>
        </table>

        <input type="hidden" id="hScript" runat="server" />
        <p>
            <asp:Button ID="btnSave" runat="server" Text="Save" Visible="false" />
            <asp:Button ID="btnCancel" runat="server" Text="Cancel" Visible="false" CausesValidation="false" />
        </p>

        <h4>Groups</h4>
        <%-- Shown instead of gvGroups when tblCtcLookup's UseOldGroups says so. --%>
        <asp:GridView ID="dgNormalGroups" runat="server" AutoGenerateColumns="false">
            <Columns>
                <asp:BoundField DataField="TagName" HeaderText="Groups" />
            </Columns>
        </asp:GridView>
        <%-- One row per role name; its dgGroups lists that role's groups (the code sets dgGroups' first header
             and appends the GroupID to each link's URL). --%>
        <asp:GridView ID="gvGroups" runat="server" AutoGenerateColumns="false" ShowHeader="false" GridLines="None">
            <Columns>
                <asp:TemplateField>
                    <ItemTemplate>
                        <asp:GridView ID="dgGroups" runat="server" AutoGenerateColumns="false" GridLines="None">
                            <Columns>
                                <asp:TemplateField HeaderText="Groups">
                                    <ItemTemplate>
                                        <igw:RedirectLinkButton ID="rlbtnGroup" runat="server" CausesValidation="false"
                                            URL="../iContact/Groups/GroupTabs1.aspx?GroupID=" />
                                        <igw:RedirectLinkButton ID="rlbtnAttendance" runat="server" CausesValidation="false"
                                            Text="Take attendance" URL="../EventAttendance/EventAttendance.aspx?GroupID=" />
                                    </ItemTemplate>
                                </asp:TemplateField>
                            </Columns>
                        </asp:GridView>
                    </ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
    </form>
    <script type="text/javascript">
        // Sets a detail's hidden field (what Save stores) and its label: the stored value (the label's text as
        // the page came) followed by the item chosen or the text typed now.
        function vvSetDetail(hfId, lblId, added) {
            var lbl = document.getElementById(lblId), hf = document.getElementById(hfId);
            if (lbl.getAttribute('data-stored') === null) lbl.setAttribute('data-stored', lbl.textContent);
            var stored = lbl.getAttribute('data-stored');
            added = added.replace(/^\s+|\s+$/g, '');
            var v = stored;
            if (added !== '' && (', ' + stored + ', ').indexOf(', ' + added + ', ') < 0)
                v = stored === '' ? added : stored + ', ' + added;
            hf.value = v;
            lbl.textContent = v;
        }
        function vvChosen(ddlId) {
            var d = document.getElementById(ddlId);
            return d.selectedIndex > 0 ? d.options[d.selectedIndex].value : '';
        }
        function vvLanguage() {
            var lang = vvChosen('ddlLanguage'), prof = vvChosen('ddlProficiency');
            vvSetDetail('hfLang', 'lblLanguages', lang === '' ? '' : (prof === '' ? lang : lang + ' (' + prof + ')'));
        }
    </script>
</body>
</html>
