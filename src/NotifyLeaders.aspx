<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="VelsaVel.NotifyLeaders.aspx.vb" Inherits="VelsaVel.NotifyLeaders" %>

<!DOCTYPE html>
<html>
<head>
    <title>Notify Leaders</title>
    <ictl:SkinResource ID="sr1" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <h3>Send a message to your leaders</h3>
        <p><asp:Label ID="lblStatus" runat="server" /></p>
        <table>
            <tr>
                <td>To:</td>
                <td><asp:TextBox ID="txtTo" runat="server" ReadOnly="true" Columns="60" /></td>
            </tr>
            <tr>
                <td>Cc:</td>
                <td><asp:TextBox ID="txtCc" runat="server" ReadOnly="true" Columns="60" /></td>
            </tr>
            <tr>
                <td>Subject:</td>
                <td><asp:TextBox ID="txtSubject" runat="server" Columns="60" /></td>
            </tr>
            <tr>
                <td>Message:</td>
                <td><asp:TextBox ID="txtMsg" runat="server" TextMode="MultiLine" Rows="10" Columns="60" /></td>
            </tr>
            <tr>
                <td></td>
                <td><ictl:SingleClickConfirmationButton ID="cfmSendEmail" runat="server" Text="Send" /></td>
            </tr>
        </table>
    </form>
</body>
</html>
