<%@ Control AutoEventWireup="false" Inherits="Controls_Messanger" %>
<div id="dvMessangerGlobal" runat="server">
    <asp:HiddenField ID="hProcessMessageResult" runat="server" />
    <asp:Literal ID="ltSuccess" runat="server" /><asp:Literal ID="ltError" runat="server" />
</div>
