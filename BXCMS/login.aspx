<%@ Page Title="Sign in" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="Login" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <asp:UpdatePanel ID="pnLogin" runat="server">
        <ContentTemplate>
            <table>
                <tr><td>User name:</td><td><asp:TextBox ID="account_username" runat="server" /></td></tr>
                <tr><td>Password:</td><td><asp:TextBox ID="account_pwd" runat="server" TextMode="Password" /></td></tr>
                <tr><td></td><td><asp:Button ID="btLogin" runat="server" Text="sign in" CssClass="button" /></td></tr>
            </table>
            <asp:Literal ID="ltError" runat="server" />
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
