<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="Membership.aspx.vb" Inherits="VelsaVel.Membership" %>

<!DOCTYPE html>
<html>
<head>
    <title>Membership</title>
    <ictl:SkinResource ID="sr1" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" />
        <h3>Membership</h3>
        <p><asp:Label ID="lblError" runat="server" /></p>
        <%-- Each input's ID is a column of tblCtcMembership: modData's PG_ helpers fill and save them by ID. --%>
        <table>
            <tr>
                <td>Service Date</td>
                <td><telerik:RadDatePicker ID="ServiceDate" runat="server" /></td>
            </tr>
            <tr>
                <td>Salvation Date</td>
                <td><telerik:RadDatePicker ID="SalDate" runat="server" /></td>
            </tr>
            <tr>
                <td>Dedication Date</td>
                <td><telerik:RadDatePicker ID="DedicationDate" runat="server" /></td>
            </tr>
            <tr>
                <td>Baptism Church</td>
                <td><asp:TextBox ID="BapCName" runat="server" /></td>
            </tr>
            <tr>
                <td>Baptised As</td>
                <td><asp:TextBox ID="BapAs" runat="server" /></td>
            </tr>
            <tr>
                <td>Baptism Date</td>
                <td><telerik:RadDatePicker ID="Bapdate" runat="server" /></td>
            </tr>
            <tr>
                <td>Baptism No.</td>
                <td><asp:TextBox ID="BapNo" runat="server" /></td>
            </tr>
            <tr>
                <td>Member Type</td>
                <td>
                    <asp:DropDownList ID="MemberType" runat="server">
                        <asp:ListItem Value="" Text="" />
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td>Member No.</td>
                <td><asp:TextBox ID="MemberNo" runat="server" /></td>
            </tr>
            <tr>
                <td>Effective From</td>
                <td><telerik:RadDatePicker ID="EffFrom" runat="server" /></td>
            </tr>
            <tr>
                <td>Effective To</td>
                <td><telerik:RadDatePicker ID="EffTo" runat="server" /></td>
            </tr>
            <tr>
                <td>Status</td>
                <td>
                    <asp:DropDownList ID="Status" runat="server">
                        <asp:ListItem Value="" Text="" />
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td>Remarks</td>
                <td><asp:TextBox ID="Remarks" runat="server" TextMode="MultiLine" Rows="3" Columns="40" /></td>
            </tr>
            <tr>
                <td>Transfer In Date</td>
                <td><telerik:RadDatePicker ID="TransInDate" runat="server" /></td>
            </tr>
            <tr>
                <td>Transferred From</td>
                <td><asp:TextBox ID="TrfFrom" runat="server" /></td>
            </tr>
            <tr>
                <td>Exit By</td>
                <td><asp:TextBox ID="ExitBy" runat="server" /></td>
            </tr>
            <tr>
                <td>Transfer Out Date</td>
                <td><telerik:RadDatePicker ID="TransOutDate" runat="server" /></td>
            </tr>
            <tr>
                <td>Transferred To</td>
                <td><asp:TextBox ID="TrfTo" runat="server" /></td>
            </tr>
            <tr>
                <td>Withdrawal Date</td>
                <td><telerik:RadDatePicker ID="WithdrawalDate" runat="server" /></td>
            </tr>
            <tr>
                <td>Deceased Date</td>
                <td><telerik:RadDatePicker ID="DecDate" runat="server" /></td>
            </tr>
            <tr>
                <td>Certificate No.</td>
                <td><asp:TextBox ID="CerNo" runat="server" /></td>
            </tr>
        </table>
        <asp:Button ID="btnSave" runat="server" Text="Save" />
    </form>
</body>
</html>
