''' <summary>
''' Shows a host folder's name and whether it propagates its permissions, and links to that folder's
''' permissions page. The sign-in check runs first. A HostID in the query string is kept in Session,
''' so a later visit without one, and the permissions page, both work on the same folder. Each load
''' also writes the folder's PropagatePermissions to Session as text.
''' </summary>
Public Class hosts_folder
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents litHead As System.Web.UI.WebControls.Literal
    Protected WithEvents FolderNameLabel As System.Web.UI.WebControls.Label
    Protected WithEvents PropagatePermissionsLabel As System.Web.UI.WebControls.Label
    Protected WithEvents PermissionsLink As System.Web.UI.WebControls.HyperLink

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Passwordstate.Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)
        litHead.Text = System.Environment.NewLine & Passwordstate.Common.ReturnCSSStyling()

        If Request.QueryString("HostID") <> "" Then Session("HostID") = Request.QueryString("HostID")

        Dim dtHostFolder As DataTable = Passwordstate.Host.QueryHostFolder(CStr(Session("HostID")))
        Dim drHostFolder As DataRow
        ' A HostID with no folder row leaves both labels, and the PropagatePermissions value in
        ' Session, as they were.
        For Each drHostFolder In dtHostFolder.Rows
            FolderNameLabel.Text = drHostFolder("FolderName").ToString
            Session("PropagatePermissions") = drHostFolder("PropagatePermissions").ToString
            If Session("PropagatePermissions") = "True" Then
                PropagatePermissionsLabel.Text = "This Folder propagates its permissions to all nested Folders."
            Else
                PropagatePermissionsLabel.Text = "This Folder does not propagate its permissions to nested Folders."
            End If
        Next
        dtHostFolder.Dispose()

        PermissionsLink.NavigateUrl = "viewpermissions.aspx?NavigatedFrom=HostsNavTree&HostID=" & Session("HostID")
    End Sub
End Class
