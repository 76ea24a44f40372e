<%@ Page Language="vb" AutoEventWireup="false" Inherits="DotNetNuke.Framework.CDefault" %>
<%-- Stand-in for the DotNetNuke host page: the modules of the tab go into ContentPane. --%>
<html>
<head runat="server"><title></title></head>
<body>
    <form id="Form" runat="server">
        <asp:PlaceHolder ID="ContentPane" runat="server" />
    </form>
</body>
</html>
