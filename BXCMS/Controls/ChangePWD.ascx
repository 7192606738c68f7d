<%@ Control AutoEventWireup="false" Inherits="Controls_ChangePWD" %>
<h3>Change password</h3>
<table>
    <tr><td>Old password:</td><td><asp:TextBox ID="old_pwd" runat="server" TextMode="Password" /></td></tr>
    <tr><td>New password:</td><td><asp:TextBox ID="account_pwd" runat="server" TextMode="Password" /></td></tr>
    <tr><td>Repeat password:</td><td><asp:TextBox ID="repeat_pwd" runat="server" TextMode="Password" /></td></tr>
    <tr><td></td><td><asp:Button ID="btChangePWD" runat="server" Text="change password" CssClass="button" /></td></tr>
</table>
<asp:LinkButton ID="lnkClose" runat="server" Text="close" />
