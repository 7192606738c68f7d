<%@ Control AutoEventWireup="false" Inherits="Controls_WebSite" %>
<h3>Web site</h3>
<asp:LinkButton ID="lnkClose" runat="server" Text="close" />
<table>
    <tr id="trSiteInfo" runat="server">
        <td>
            <table>
                <tr><td>Name:</td><td><asp:Literal ID="ltSiteName" runat="server" /></td></tr>
                <tr><td>Preview URL:</td><td><asp:Literal ID="ltURLPrev" runat="server" /></td></tr>
                <tr><td>Preview service URL:</td><td><asp:Literal ID="ltSvcPrev" runat="server" /></td></tr>
                <tr><td>Production URL:</td><td><asp:Literal ID="ltURLProd" runat="server" /></td></tr>
                <tr><td>Production service URL:</td><td><asp:Literal ID="ltSvcProd" runat="server" /></td></tr>
                <tr><td>Active:</td><td><asp:Literal ID="isActive" runat="server" /></td></tr>
            </table>
            <asp:LinkButton ID="lnkEdit" runat="server" Text="edit" />
            <asp:LinkButton ID="lnkProceed" runat="server" Text="proceed to content management" />
        </td>
    </tr>
    <tr id="trEdit" runat="server">
        <td>
            <table>
                <tr><td>Name:</td><td><asp:TextBox ID="site_name" runat="server" /></td></tr>
                <tr><td>Preview URL:</td><td><asp:TextBox ID="site_url_prev" runat="server" AutoPostBack="true" />
                    <asp:LinkButton ID="lnk_site_url_prev" runat="server" Text="test" /></td></tr>
                <tr><td>Preview service URL:</td><td><asp:TextBox ID="site_svc_prev" runat="server" AutoPostBack="true" />
                    <asp:LinkButton ID="lnk_site_svc_prev" runat="server" Text="test" />
                    <asp:LinkButton ID="lnk_svc_prev_content" runat="server" Text="clear content cache" />
                    <asp:LinkButton ID="lnk_svc_prev_file" runat="server" Text="clear image store" /></td></tr>
                <tr><td>Production URL:</td><td><asp:TextBox ID="site_url_prod" runat="server" AutoPostBack="true" />
                    <asp:LinkButton ID="lnk_site_url_prod" runat="server" Text="test" /></td></tr>
                <tr><td>Production service URL:</td><td><asp:TextBox ID="site_svc_prod" runat="server" AutoPostBack="true" />
                    <asp:LinkButton ID="lnk_site_svc_prod" runat="server" Text="test" />
                    <asp:LinkButton ID="lnk_svc_prod_content" runat="server" Text="clear content cache" />
                    <asp:LinkButton ID="lnk_svc_prod_file" runat="server" Text="clear image store" /></td></tr>
                <tr><td>Max file size:</td><td><asp:TextBox ID="site_max_file_size" runat="server" /></td></tr>
            </table>
            <div>
                <asp:Button ID="btUpdate" runat="server" Text="save" CssClass="button_green" />
                <asp:Button ID="btActive" runat="server" Text="deactivate" CssClass="button_red" />
                <asp:Button ID="btDelete" runat="server" Text="delete" CssClass="button_red" />
                <asp:LinkButton ID="lnkCloseEdit" runat="server" Text="cancel" />
            </div>
        </td>
    </tr>
</table>
