<%@ Control AutoEventWireup="false" Inherits="Controls_ftbc" %>
<%@ Register TagPrefix="FTB" Namespace="FreeTextBoxControls" Assembly="FreeTextBox" %>
<FTB:FreeTextBox ID="ftb" runat="server" />
