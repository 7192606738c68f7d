<%@ Page AutoEventWireup="false" Inherits="ErrorPage" %>
<!DOCTYPE html>
<html>
<head><title>BXCMS error</title></head>
<body>
    <h3>The application cannot run</h3>
    <p><asp:Literal ID="ltError" runat="server" /></p>
</body>
</html>
