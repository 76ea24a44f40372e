<%@ Control Language="vb" AutoEventWireup="false" Inherits="TelmeTro.Articles.Settings" %>
<table class="Normal">
    <tr><td>Articles per page</td><td><asp:DropDownList ID="drpNumber" runat="server">
        <asp:ListItem>2</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>50</asp:ListItem>
    </asp:DropDownList></td></tr>
    <tr><td>Sort by</td><td><asp:DropDownList ID="drpSortField" runat="server">
        <asp:ListItem Value="CreatedDate">Newest</asp:ListItem><asp:ListItem Value="PublishDate">Publish date</asp:ListItem>
        <asp:ListItem Value="ExpireDate">Expire date</asp:ListItem><asp:ListItem Value="NumberOfViews">Most viewed</asp:ListItem><asp:ListItem Value="Title">Title</asp:ListItem>
    </asp:DropDownList></td></tr>
    <tr><td>Published within</td><td><asp:DropDownList ID="drpDateRange" runat="server">
        <asp:ListItem Value="-1">Any time</asp:ListItem><asp:ListItem Value="1">1 day</asp:ListItem><asp:ListItem Value="7">7 days</asp:ListItem>
        <asp:ListItem Value="30">30 days</asp:ListItem><asp:ListItem Value="365">1 year</asp:ListItem>
    </asp:DropDownList></td></tr>
    <tr><td>Filter by category</td><td><asp:CheckBox ID="chkFilterByCategory" runat="server" AutoPostBack="True" />
        <dnn:DualListControl ID="ctlCategories" runat="server" DataTextField="Name" DataValueField="CategoryId" RepeatDirection="Horizontal" />
        <asp:RadioButtonList ID="rblCategoryMatch" runat="server" />
        <asp:Label ID="lblNoCategories" runat="server" Text="The categories module is not installed." /></td></tr>
    <tr><td>Image width</td><td><asp:TextBox ID="txtImageWidth" runat="server" Columns="5" /></td></tr>
    <tr><td>Image alignment</td><td><asp:DropDownList ID="drpImageAlignment" runat="server">
        <asp:ListItem Value="">Default</asp:ListItem><asp:ListItem Value="1">Left</asp:ListItem><asp:ListItem Value="2">Right</asp:ListItem><asp:ListItem Value="Alternate">Alternate</asp:ListItem>
    </asp:DropDownList></td></tr>
    <tr><td>Show search</td><td><asp:CheckBox ID="chkShowSearch" runat="server" /></td></tr>
    <tr><td>Show categories</td><td><asp:CheckBox ID="chkShowCategory" runat="server" /></td></tr>
    <tr><td>Show read more</td><td><asp:CheckBox ID="chkShowReadMore" runat="server" /></td></tr>
    <tr><td>Site wide</td><td><asp:CheckBox ID="chkSiteWide" runat="server" /></td></tr>
    <tr><td>Require approval</td><td><asp:CheckBox ID="chkRequireApproval" runat="server" /></td></tr>
    <tr><td>Featured only</td><td><asp:CheckBox ID="chkFeatured" runat="server" /></td></tr>
    <tr><td>Custom select</td><td><asp:TextBox ID="txtCustomSelect" runat="server" TextMode="MultiLine" Rows="3" Columns="60" /></td></tr>
    <tr><td>Template</td><td><asp:DropDownList ID="drpTemplate" runat="server"><asp:ListItem>Default</asp:ListItem></asp:DropDownList></td></tr>
    <tr><td>Allow comments</td><td><asp:CheckBox ID="chkAllowComments" runat="server" /></td></tr>
    <tr><td>Anonymous comments</td><td><asp:CheckBox ID="chkAnonymousComments" runat="server" /></td></tr>
    <tr><td>Hide paging</td><td><asp:CheckBox ID="chkHidePaging" runat="server" /></td></tr>
    <tr><td>More articles link</td><td><asp:CheckBox ID="chkMoreArticles" runat="server" />
        <asp:DropDownList ID="drpPage" runat="server" DataTextField="TabName" DataValueField="TabID" /></td></tr>
</table>
