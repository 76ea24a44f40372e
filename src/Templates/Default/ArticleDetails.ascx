<%@ Control Language="vb" AutoEventWireup="false" Inherits="TelmeTro.Articles.ArticleDetailsTemplateBase" %>
<h2><asp:Label ID="lblTitle" runat="server" /></h2>
<h4><asp:Label ID="lblSubhead" runat="server" /></h4>
<asp:Image ID="imgArticleImage" runat="server" ImageAlign="Right" />
<div class="Normal">By <asp:HyperLink ID="hypUser" runat="server" /> on <asp:Label ID="lblDatePosted" runat="server" /> | Views: <asp:Label ID="lblViews" runat="server" /></div>
<div class="Normal"><asp:Label ID="lblDescription" runat="server" /></div>
<div class="Normal"><asp:Label ID="lblArticle" runat="server" /></div>
<asp:LinkButton ID="cmdReturn" runat="server" Text="Return" CausesValidation="False" />
<asp:PlaceHolder ID="phComments" runat="server" />
