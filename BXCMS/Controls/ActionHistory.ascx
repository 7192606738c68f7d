<%@ Control AutoEventWireup="false" Inherits="Controls_ActionHistory" %>
<asp:LinkButton ID="lnkShow" runat="server" Text="show action history" />
<div id="dvHistory" runat="server">
    <p><asp:Literal ID="ltHeader" runat="server" /> <asp:LinkButton ID="lnkClose" runat="server" Text="close history" /></p>
    <asp:Literal ID="ltNoRecords" runat="server" Text="No actions recorded." />
    <asp:Repeater ID="rpt" runat="server">
        <HeaderTemplate>
            <table>
                <tr><th>When</th><th>Who</th><th>Action</th></tr>
        </HeaderTemplate>
        <ItemTemplate>
                <tr id="rowItem" runat="server">
                    <td><asp:Literal ID="modDT" runat="server" /></td>
                    <td><asp:Literal ID="modUser" runat="server" /></td>
                    <td><asp:Literal ID="action_desc" runat="server" /></td>
                </tr>
        </ItemTemplate>
        <FooterTemplate>
            </table>
        </FooterTemplate>
    </asp:Repeater>
</div>
