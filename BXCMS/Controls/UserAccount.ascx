<%@ Control AutoEventWireup="false" Inherits="Controls_UserAccount" %>
<h3>User accounts</h3>
<asp:LinkButton ID="lnkClose" runat="server" Text="close" />
<table>
    <tr id="trNewAccount" runat="server">
        <td><asp:LinkButton ID="lnkNewAccount" runat="server" Text="New account" /></td>
    </tr>
    <tr id="trGrid" runat="server">
        <td>
            <asp:CheckBox ID="isShowActiveOnly" runat="server" Text="Active accounts only" AutoPostBack="true" />
            <asp:Literal ID="ltNoUserRecords" runat="server" />
            <asp:Repeater ID="rpt" runat="server">
                <HeaderTemplate>
                    <table>
                        <tr><th>User name</th><th>Active</th><th>Sites</th><th>Actions</th><th>Modified</th><th></th></tr>
                </HeaderTemplate>
                <ItemTemplate>
                        <tr id="rowItem" runat="server">
                            <td><asp:HiddenField ID="account_id" runat="server" /><asp:Literal ID="account_uid" runat="server" /></td>
                            <td><asp:Literal ID="isActive" runat="server" /></td>
                            <td><asp:Literal ID="SiteCounter" runat="server" /></td>
                            <td><asp:Literal ID="ActionCounter" runat="server" /></td>
                            <td><asp:Literal ID="modDT" runat="server" /></td>
                            <td><asp:LinkButton ID="lnkEdit" runat="server" CommandName="EditAccount" Text="edit" /></td>
                        </tr>
                </ItemTemplate>
                <FooterTemplate>
                    </table>
                </FooterTemplate>
            </asp:Repeater>
        </td>
    </tr>
    <tr id="trEdit" runat="server">
        <td>
            <table>
                <tr><td>User name:</td><td><asp:TextBox ID="account_uid" runat="server" /></td></tr>
                <tr id="trSetPWD" runat="server"><td></td><td><asp:LinkButton ID="lnkSetPWD" runat="server" Text="Reset password" /></td></tr>
                <tr id="trPWD" runat="server"><td>Password:</td><td><asp:TextBox ID="account_pwd" runat="server" TextMode="Password" /></td></tr>
                <tr id="trRepeatPWD" runat="server"><td>Repeat password:</td><td><asp:TextBox ID="repeat_pwd" runat="server" TextMode="Password" /></td></tr>
            </table>
            <asp:Literal ID="ltNoSiteRecords" runat="server" />
            <asp:Repeater ID="rptSite" runat="server">
                <HeaderTemplate>
                    <table>
                        <tr><th>Site</th><th>Publisher</th><th>Deployer</th><th>Site administrator</th></tr>
                </HeaderTemplate>
                <ItemTemplate>
                        <tr id="rowItem" runat="server">
                            <td><asp:HiddenField ID="site_id" runat="server" /><asp:CheckBox ID="isSite" runat="server" /><asp:Literal ID="site_name" runat="server" /></td>
                            <td><asp:RadioButtonList ID="isPublisher" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="0" Text="No" /><asp:ListItem Value="1" Text="Yes" /></asp:RadioButtonList></td>
                            <td><asp:RadioButtonList ID="isDeployer" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="0" Text="No" /><asp:ListItem Value="1" Text="Yes" /></asp:RadioButtonList></td>
                            <td><asp:RadioButtonList ID="isSiteAdmin" runat="server" RepeatDirection="Horizontal"><asp:ListItem Value="0" Text="No" /><asp:ListItem Value="1" Text="Yes" /></asp:RadioButtonList></td>
                        </tr>
                </ItemTemplate>
                <FooterTemplate>
                    </table>
                </FooterTemplate>
            </asp:Repeater>
            <div>
                <asp:Button ID="btUpdate" runat="server" Text="save" CssClass="button_green" />
                <asp:Button ID="btActive" runat="server" Text="deactivate" CssClass="button_red" />
                <asp:Button ID="btDelete" runat="server" Text="delete" CssClass="button_red" />
                <asp:LinkButton ID="lnkCloseEdit" runat="server" Text="back to the list" />
            </div>
        </td>
    </tr>
</table>
