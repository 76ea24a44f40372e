<%@ Page Language="vb" AutoEventWireup="false" Inherits="DotNetNuke.Framework.CDefault" %>
<html>
<head runat="server"><title></title></head>
<body>
    <form id="Form" runat="server">
        <asp:PlaceHolder ID="ContentPane" runat="server" />
    </form>
</body>
</html>
