<%@ Page AutoEventWireup="false" Inherits="ftb_imagegallery" %>
<%@ Register TagPrefix="FTB" Namespace="FreeTextBoxControls" Assembly="FreeTextBox" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Images</title>
</head>
<body>
    <form id="form1" runat="server">
        <FTB:ImageGallery ID="ftb1" runat="server" />
    </form>
</body>
</html>
