<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="LandingPage_SELDETIA.aspx.vb" Inherits="VelsaVel.LandingPage_SELDETIA" %>

<!DOCTYPE html>
<html>
<head>
    <title>Welcome</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="lblStatus" runat="server" />

        <asp:Panel ID="pnlTakeAtt" runat="server">
            <asp:Image ID="TakeAtt" runat="server" AlternateText="Take Attendance" />
            <h3>Take Attendance</h3>
            <igw:RedirectLinkButton ID="TakeAtt1" runat="server" /><br />
            <igw:RedirectLinkButton ID="TakeAtt2" runat="server" /><br />
            <igw:RedirectLinkButton ID="TakeAtt3" runat="server" /><br />
        </asp:Panel>

        <asp:Panel ID="pnlUpdProfile" runat="server">
            <asp:HyperLink ID="UpdProfile" runat="server" NavigateUrl="MyProfile.aspx" Text="Update My Profile" />
        </asp:Panel>

        <asp:Panel ID="pnlDL5E" runat="server">
            <asp:HyperLink ID="DL5E" runat="server" Text="Download Cell Meeting Guide" />
        </asp:Panel>

        <asp:Panel ID="pnlEditHist" runat="server">
            <asp:Image ID="EditHist" runat="server" AlternateText="Edit Attendance History" />
            <h3>Edit Attendance History</h3>
            <igw:RedirectLinkButton ID="EditHist1" runat="server" /><br />
            <igw:RedirectLinkButton ID="EditHist2" runat="server" /><br />
            <igw:RedirectLinkButton ID="EditHist3" runat="server" /><br />
        </asp:Panel>

        <asp:Panel ID="pnlMyCtc" runat="server">
            <asp:Image ID="MyCtc" runat="server" AlternateText="My Groups" />
            <h3>My Groups</h3>
            <igw:RedirectLinkButton ID="MyCtc1" runat="server" /><br />
            <igw:RedirectLinkButton ID="MyCtc2" runat="server" /><br />
            <igw:RedirectLinkButton ID="MyCtc3" runat="server" /><br />
        </asp:Panel>

        <asp:Panel ID="pnlContactZP" runat="server">
            Zone Pastor: <asp:Label ID="lblContactZP" runat="server" />
            <asp:HyperLink ID="ContactZP" runat="server" Text="Contact Zone Pastor" />
        </asp:Panel>

        <asp:Panel ID="pnlViewRpts" runat="server">
            <asp:ImageButton ID="ViewRpts" runat="server" AlternateText="View Reports" />
        </asp:Panel>

        <asp:Panel ID="pnlContactDP" runat="server">
            District Pastor: <asp:Label ID="lblContactDP" runat="server" />
            <asp:HyperLink ID="ContactDP" runat="server" Text="Contact District Pastor" />
        </asp:Panel>

        <asp:Panel ID="pnlContactDJCL" runat="server">
            <asp:HyperLink ID="ContactDJCL" runat="server" Text="Contact DJCL" />
        </asp:Panel>
    </form>
</body>
</html>
