<%@ Page AutoEventWireup="false" Inherits="hosts_folder" %>
<!DOCTYPE html>
<html>
<head>
    <title>Folder</title>
    <asp:Literal ID="litHead" runat="server" />
</head>
<body>
    <h2><asp:Label ID="FolderNameLabel" runat="server" /></h2>
    <p><asp:Label ID="PropagatePermissionsLabel" runat="server" /></p>
    <p><asp:HyperLink ID="PermissionsLink" runat="server" CssClass="stLink2">Folder Permissions</asp:HyperLink></p>
</body>
</html>
