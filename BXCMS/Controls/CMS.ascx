<%@ Control AutoEventWireup="false" Inherits="Controls_CMS" %>
<%@ Register TagPrefix="bx" TagName="ActionHistory" Src="~/Controls/ActionHistory.ascx" %>
<%@ Register TagPrefix="bx" TagName="ftbc" Src="~/Controls/ftbc.ascx" %>
<h3>Content management: <asp:Literal ID="site_name" runat="server" /></h3>
<asp:LinkButton ID="lnkClose" runat="server" Text="close" />
<p>Preview site: <asp:HyperLink ID="site_url_prev" runat="server" Target="_blank" /> <asp:Literal ID="ltPrevOK" runat="server" /><br />
Production site: <asp:HyperLink ID="site_url_prod" runat="server" Target="_blank" /> <asp:Literal ID="ltProdOK" runat="server" /></p>
<table>
    <tr id="trContentBoxInfo" runat="server">
        <td>
            <asp:Literal ID="ltContainerBoxInfo" runat="server" />
            <asp:LinkButton ID="lnkReloadBoxes" runat="server" Text="reload" />
            <asp:LinkButton ID="lnkNewBox" runat="server" Text="new container" />
            <asp:Repeater ID="rptBoxes" runat="server">
                <HeaderTemplate>
                    <table>
                        <tr><th>ID</th><th>Name</th><th>Relative URL</th><th>Active</th><th>Items</th><th>Published</th><th>Deployed</th><th>Modified by</th><th>Modified</th><th></th></tr>
                </HeaderTemplate>
                <ItemTemplate>
                        <tr id="rowItem" runat="server">
                            <td><asp:HiddenField ID="box_id" runat="server" /><asp:Literal ID="ltBoxID" runat="server" /></td>
                            <td><asp:Literal ID="box_name" runat="server" /></td>
                            <td><asp:Literal ID="box_relative_url" runat="server" /></td>
                            <td><asp:Literal ID="isActive" runat="server" /></td>
                            <td><asp:Literal ID="ContentCount" runat="server" /></td>
                            <td><asp:Literal ID="PreviewContentCount" runat="server" /></td>
                            <td><asp:Literal ID="DeployedContentCount" runat="server" /></td>
                            <td><asp:Literal ID="modUser" runat="server" /></td>
                            <td><asp:Literal ID="modDT" runat="server" /></td>
                            <td><asp:LinkButton ID="lnkEdit" runat="server" CommandName="EditBox" Text="edit" />
                                <asp:LinkButton ID="lnkSelectBox" runat="server" CommandName="OpenBoxItems" Text="content items" /></td>
                        </tr>
                </ItemTemplate>
                <FooterTemplate>
                    </table>
                </FooterTemplate>
            </asp:Repeater>
        </td>
    </tr>
    <tr id="trEditContentBox" runat="server">
        <td>
            <p><asp:Literal ID="ltContentBoxHeader" runat="server" /> <asp:LinkButton ID="lnkCloseCointentBox" runat="server" Text="close" /></p>
            <table>
                <tr><td>Name *</td><td><asp:TextBox ID="box_name" runat="server" /></td></tr>
                <tr><td>Relative URL *</td><td><asp:TextBox ID="box_relative_url" runat="server" /></td></tr>
                <tr><td>Description</td><td><asp:TextBox ID="box_desc" runat="server" TextMode="MultiLine" /></td></tr>
            </table>
            <asp:Button ID="btUpdateBox" runat="server" Text="save" CssClass="button_green" />
            <asp:Button ID="btActivateBox" runat="server" Text="save and deactivate" CssClass="button_red" />
            <asp:Button ID="btDeleteBox" runat="server" Text="delete" CssClass="button_red" />
        </td>
    </tr>
    <tr id="trContentInfo" runat="server">
        <td>
            <p><asp:Literal ID="ltContentBoxItemsHeader" runat="server" /> <asp:LinkButton ID="lnkCloseContainerList" runat="server" Text="close" /></p>
            <asp:Literal ID="ltContainerInfo" runat="server" />
            <asp:LinkButton ID="lnkReloadContentItems" runat="server" Text="reload" />
            <asp:LinkButton ID="lnkNewContent" runat="server" Text="new content item" />
            <asp:LinkButton ID="lnkClearPreviewCache" runat="server" Text="clear preview cache" />
            <asp:LinkButton ID="lnkClearProductionCache" runat="server" Text="clear production cache" />
            <asp:Repeater ID="rptContentItems" runat="server">
                <HeaderTemplate>
                    <table>
                        <tr><th>ID</th><th>Description</th><th>Default</th><th>Published</th><th>Deployed</th><th>Expires</th><th>Modified by</th><th>Modified</th><th></th></tr>
                </HeaderTemplate>
                <ItemTemplate>
                        <tr id="rowItem" runat="server">
                            <td><asp:HiddenField ID="content_id" runat="server" /><asp:Literal ID="ContentID" runat="server" /></td>
                            <td><asp:Literal ID="content_name" runat="server" /></td>
                            <td><asp:Literal ID="isDefault" runat="server" /></td>
                            <td><asp:Literal ID="isPublished" runat="server" /></td>
                            <td><asp:Literal ID="isDeployed" runat="server" /></td>
                            <td><asp:Literal ID="expire_dt" runat="server" /></td>
                            <td><asp:Literal ID="modUser" runat="server" /></td>
                            <td><asp:Literal ID="modDT" runat="server" /></td>
                            <td><asp:LinkButton ID="lnkEditContent" runat="server" CommandName="EditContent" Text="edit" /></td>
                        </tr>
                </ItemTemplate>
                <FooterTemplate>
                    </table>
                </FooterTemplate>
            </asp:Repeater>
        </td>
    </tr>
    <tr id="trEditContent" runat="server">
        <td>
            <p><asp:Literal ID="ltContentBoxItemsHeaderEdit" runat="server" /><br />
            <asp:Literal ID="ltContentHeader" runat="server" /> <asp:LinkButton ID="lnkCloseContent" runat="server" Text="close" /></p>
            <table>
                <tr><td>Description</td><td><asp:TextBox ID="content_desc" runat="server" /></td></tr>
                <tr id="trExpire" runat="server">
                    <td>Expires</td>
                    <td>
                        <asp:TextBox ID="expire_dt" runat="server" />
                        <asp:ImageButton ID="imgCalendar" runat="server" AlternateText="pick a day" />
                        hour <asp:ListBox ID="lbHours" runat="server" Rows="1" AutoPostBack="true" />
                        minute <asp:ListBox ID="lbMinues" runat="server" Rows="1" AutoPostBack="true" />
                        <asp:LinkButton ID="lnkClearExpiration" runat="server" Text="clear" />
                        <div id="divCalendar" runat="server">
                            <asp:Calendar ID="cal" runat="server" />
                            <asp:LinkButton ID="lnkCloseCalendar" runat="server" Text="close calendar" />
                        </div>
                    </td>
                </tr>
            </table>
            <bx:ftbc ID="ftbc1" runat="server" />
            <div>
                <asp:Button ID="btUpdate" runat="server" Text="save" CssClass="button_green" />
                <asp:Button ID="btPublish" runat="server" Text="save and publish" CssClass="button_green" />
                <asp:Button ID="btDeploy" runat="server" Text="save and deploy" CssClass="button_green" />
                <asp:Button ID="btDefault" runat="server" Text="save as default" CssClass="button" />
                <asp:Button ID="btDelete" runat="server" Text="delete" CssClass="button_red" />
                <asp:LinkButton ID="lnkReplicate" runat="server" Text="replicate" />
            </div>
        </td>
    </tr>
</table>
<bx:ActionHistory ID="ActionHistory1" runat="server" />
