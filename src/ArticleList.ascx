<%@ Control Language="vb" AutoEventWireup="false" Inherits="TelmeTro.Articles.ArticleList" %>
<asp:Panel ID="pnlSearch" runat="server" DefaultButton="cmdSearch" CssClass="Normal">
    <asp:TextBox ID="txtSearch" runat="server" /> <asp:Button ID="cmdSearch" runat="server" Text="Search" CausesValidation="False" />
</asp:Panel>
<asp:PlaceHolder ID="phTemplate" runat="server" />
