<%@ Control Language="vb" AutoEventWireup="false" Inherits="TelmeTro.Articles.ArticleListBase" %>
<asp:Label ID="lblMessage" runat="server" CssClass="NormalRed" />
<% If IsEditable Then %><a href="<%= EditUrl() %>">Add Article</a><% End If %>
<asp:DataList ID="lstArticles" runat="server" OnItemDataBound="Item_Bound" Width="100%">
    <ItemTemplate>
        <div class="Article">
            <asp:Image ID="imgArticleImage" runat="server" />
            <h3><asp:HyperLink ID="titleLink" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "Title") %>' /></h3>
            <div class="Normal"><%# DataBinder.Eval(Container.DataItem, "PublishDate", "{0:d}") %> <asp:Label ID="lblCategories" runat="server" /></div>
            <div class="Normal"><%# DataBinder.Eval(Container.DataItem, "Description") %></div>
            <asp:HyperLink ID="lnkReadMore" runat="server" Text="Read more..." Visible="False" />
            <asp:HyperLink ID="lnkComments" runat="server" />
            <asp:HyperLink ID="lnkEdit" runat="server" Text="Edit" Visible='<%# IsEditable %>' NavigateUrl='<%# EditUrl("ItemID", DataBinder.Eval(Container.DataItem, "ItemID")) %>' />
        </div>
    </ItemTemplate>
    <FooterTemplate>
        <asp:HyperLink ID="lnkMoreArticles" runat="server" Text="More Articles..." />
    </FooterTemplate>
</asp:DataList>
<dnn:PagingControl ID="ctlPagingControl" runat="server" CssClass="Normal" />
