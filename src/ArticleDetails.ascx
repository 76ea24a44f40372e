<%@ Control Language="vb" AutoEventWireup="false" Inherits="TelmeTro.Articles.ArticleDetails" %>
<asp:PlaceHolder ID="phTemplate" runat="server" />
