<%@ Page Title="BXCMS" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="_Default" %>
<%@ Register TagPrefix="bx" TagName="Messanger" Src="~/Controls/Messanger.ascx" %>
<%@ Register TagPrefix="bx" TagName="ChangePWD" Src="~/Controls/ChangePWD.ascx" %>
<%@ Register TagPrefix="bx" TagName="UserAccount" Src="~/Controls/UserAccount.ascx" %>
<%@ Register TagPrefix="bx" TagName="WebSite" Src="~/Controls/WebSite.ascx" %>
<%@ Register TagPrefix="bx" TagName="CMS" Src="~/Controls/CMS.ascx" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <asp:UpdatePanel ID="pnDefault" runat="server">
        <ContentTemplate>
            <bx:Messanger ID="Messanger1" runat="server" />
            <div id="dvContent" runat="server">
                <table>
                    <tr>
                        <td valign="top">
                            <div><asp:LinkButton ID="lnkChangePWD" runat="server" Text="Change password" /></div>
                            <div id="dvManageAccounts" runat="server"><asp:LinkButton ID="lnkManageAccounts" runat="server" Text="Manage user accounts" /></div>
                            <div id="dvNewSite" runat="server"><asp:LinkButton ID="lnkNewSite" runat="server" Text="New web site" /></div>
                            <p><asp:Literal ID="ltSiteMessage" runat="server" /></p>
                            <asp:Repeater ID="rpt" runat="server">
                                <ItemTemplate>
                                    <div><asp:HiddenField ID="site_id" runat="server" /><asp:LinkButton ID="site_name" runat="server" CommandName="SelectSite" /></div>
                                </ItemTemplate>
                            </asp:Repeater>
                        </td>
                        <td valign="top">
                            <bx:ChangePWD ID="ChangePWD1" runat="server" />
                            <bx:UserAccount ID="UserAccount1" runat="server" />
                            <bx:WebSite ID="WebSite1" runat="server" />
                            <bx:CMS ID="CMS1" runat="server" />
                        </td>
                    </tr>
                </table>
            </div>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
