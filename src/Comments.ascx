<%@ Control Language="vb" AutoEventWireup="false" Inherits="TelmeTro.Articles.Comments" %>
<h3>Comments</h3>
<asp:Repeater ID="lstComments" runat="server">
    <ItemTemplate>
        <p class="Normal"><b><%# DataBinder.Eval(Container.DataItem, "UserName") %></b> (<%# DataBinder.Eval(Container.DataItem, "CreatedDate") %>):<br />
        <%# Server.HtmlEncode(DataBinder.Eval(Container.DataItem, "Comment")) %></p>
    </ItemTemplate>
</asp:Repeater>
<asp:Label ID="lblMessage" runat="server" CssClass="Normal" Text="Sign in to add a comment." />
<asp:Panel ID="pnlAddComment" runat="server">
    <asp:TextBox ID="txtComment" runat="server" TextMode="MultiLine" Rows="4" Columns="60" />
    <asp:RequiredFieldValidator ID="valComment" runat="server" ControlToValidate="txtComment" ErrorMessage="Please enter a comment." Display="Dynamic" />
    <br /><asp:LinkButton ID="cmdAddComment" runat="server" Text="Add Comment" />
</asp:Panel>
