<%@ Page AutoEventWireup="false" Inherits="CustomerPage" %>
<!DOCTYPE html>
<html>
<head><title>Example customer site</title></head>
<body>
    <h2>Example customer site</h2>
    <div id="content"><asp:Literal ID="ltContent" runat="server" /></div>
</body>
</html>
