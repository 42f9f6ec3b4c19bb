<%@ Page AutoEventWireup="false" Inherits="hosts_viewpermissions" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Folder Permissions</title>
    <asp:Literal ID="litHead" runat="server" />
</head>
<body>
    <form id="form1" runat="server">
        <p>Site: <telerik:RadComboBox ID="Sites" runat="server" /></p>
        <p>
            <asp:TextBox ID="SearchTextBox" runat="server" />
            <asp:ImageButton ID="SearchButton" runat="server" AlternateText="Search" ImageUrl="~/images/search-16.png" />
            <asp:RadioButtonList ID="SearchForRadioButton" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" RepeatLayout="Flow">
                <asp:ListItem Value="User" Selected="True">User Accounts</asp:ListItem>
                <asp:ListItem Value="SecurityGroup">Security Groups</asp:ListItem>
            </asp:RadioButtonList>
            <asp:ImageButton ID="ViewDetailsButton" runat="server" Enabled="false" AlternateText="View Details" ImageUrl="~/images/grey-view-members-16.png" />
        </p>
        <table>
            <tr><th>Search Results</th><th></th><th>Permissions</th></tr>
            <tr>
                <td><telerik:RadListBox ID="SearchResultsListBox" runat="server" Width="250px" /></td>
                <td>
                    <telerik:RadButton ID="GrantButton" runat="server" Text="Grant &gt;&gt;" /><br />
                    <telerik:RadButton ID="RevokeButton" runat="server" Text="&lt;&lt; Revoke" />
                </td>
                <td><telerik:RadListBox ID="PermissionsListBox" runat="server" Width="250px" /></td>
            </tr>
        </table>
        <telerik:RadListBox ID="Hidden_PermissionsListBox" runat="server" Visible="false" />
        <p><asp:Label ID="StatusLabel" runat="server" /></p>
        <p>
            <asp:LinkButton ID="SaveButton" runat="server" CssClass="stLink2">Save</asp:LinkButton>
            <asp:LinkButton ID="CancelButton" runat="server" CssClass="stLink2">Cancel</asp:LinkButton>
        </p>
    </form>
</body>
</html>
