<%@ Control Language="vb" AutoEventWireup="false" Inherits="TelmeTro.Articles.EditArticle" %>
<asp:Label ID="lblMessage" runat="server" CssClass="NormalRed" />
<table class="Normal">
    <tr><td>Title</td><td><asp:TextBox ID="txtTitle" runat="server" Columns="60" />
        <asp:RequiredFieldValidator ID="valTitle" runat="server" ControlToValidate="txtTitle" ErrorMessage="Please enter a title." Display="Dynamic" /></td></tr>
    <tr><td>Description</td><td><dnn:TextEditor ID="teDescription" runat="server" />
        <asp:RequiredFieldValidator ID="valDescription" runat="server" ControlToValidate="teDescription" ErrorMessage="Please enter a description." Display="Dynamic" /></td></tr>
    <tr><td>Categories</td><td><dnn:DualListControl ID="ctlCategories" runat="server" DataTextField="Name" DataValueField="CategoryId" RepeatDirection="Horizontal" />
        <asp:Label ID="lblNoCategories" runat="server" Text="No categories have been added." /></td></tr>
    <tr><td>Keywords</td><td><asp:TextBox ID="txtKeywords" runat="server" Columns="60" /></td></tr>
    <tr><td>Image</td><td><dnn:UrlControl ID="ctlImage" runat="server" /></td></tr>
    <tr><td>Details</td><td><asp:RadioButtonList ID="rblDetailType" runat="server" AutoPostBack="True" RepeatDirection="Horizontal">
            <asp:ListItem Value="NoLink">No details</asp:ListItem>
            <asp:ListItem Value="HTML">Text</asp:ListItem>
            <asp:ListItem Value="Internal">A page of this site</asp:ListItem>
            <asp:ListItem Value="External">Another site</asp:ListItem>
        </asp:RadioButtonList></td></tr>
    <tr><td><dnn:LabelControl ID="plDetails" runat="server" /></td><td><asp:TextBox ID="txtExternal" runat="server" Columns="60" />
        <asp:DropDownList ID="cboInternal" runat="server" DataTextField="TabName" DataValueField="TabID" />
        <dnn:TextEditor ID="teDetails" runat="server" /></td></tr>
    <tr id="trApproval" runat="server"><td>Approved</td><td><asp:CheckBox ID="chkApproved" runat="server" /></td></tr>
    <tr><td>Publish date</td><td><asp:TextBox ID="txtPublishDate" runat="server" /> <asp:HyperLink ID="cmdCalendar" runat="server" Text="Calendar" />
        <asp:CompareValidator ID="valPublishDate" runat="server" ControlToValidate="txtPublishDate" Operator="DataTypeCheck" Type="Date" EnableClientScript="False" ErrorMessage="Please enter a valid date." Display="Dynamic" /></td></tr>
    <tr><td>Expire date</td><td><asp:TextBox ID="txtExpireDate" runat="server" /> <asp:HyperLink ID="cmdCalendar2" runat="server" Text="Calendar" />
        <asp:CompareValidator ID="valExpireDate" runat="server" ControlToValidate="txtExpireDate" Operator="DataTypeCheck" Type="Date" EnableClientScript="False" ErrorMessage="Please enter a valid date." Display="Dynamic" /></td></tr>
    <tr><td>Featured</td><td><asp:CheckBox ID="chkFeatured" runat="server" /></td></tr>
</table>
<asp:LinkButton ID="cmdUpdate" runat="server" Text="Update" />
<asp:LinkButton ID="cmdCancel" runat="server" Text="Cancel" CausesValidation="False" />
<asp:LinkButton ID="cmdDelete" runat="server" Text="Delete" CausesValidation="False" />
<dnn:ModuleAuditControl ID="ctlAudit" runat="server" CssClass="Normal" />
