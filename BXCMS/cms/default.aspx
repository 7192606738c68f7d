<%@ Page AutoEventWireup="false" Inherits="cms_Default" %>
<!DOCTYPE html>
<html>
<head><title>BXCMS content service</title></head>
<body><form id="form1" runat="server"></form></body>
</html>
