Imports System.Data
Imports System.Data.SqlClient
Imports Telerik.Web.UI
Imports System.IO

''' <summary>
''' Lets a user view and edit which users and security groups hold permissions on one host folder.
''' PermissionsListBox is the editable set of grants, SearchResultsListBox holds candidates that can
''' be granted, and Hidden_PermissionsListBox keeps the grants as first loaded. Save compares the
''' two permission lists to work out what to add and remove.
''' </summary>
Public Class hosts_viewpermissions
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Filled once, on the first request, with the styling markup from the common helper, preceded
    ''' by a newline.
    ''' </summary>
    Protected WithEvents litHead As System.Web.UI.WebControls.Literal
    Protected WithEvents RadCodeBlock2 As Telerik.Web.UI.RadCodeBlock
    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents RadScriptManager1 As Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadAjaxManager1 As Telerik.Web.UI.RadAjaxManager
    Protected WithEvents Image2 As System.Web.UI.WebControls.Image
    Protected WithEvents RadCodeBlock1 As Telerik.Web.UI.RadCodeBlock
    Protected WithEvents RadTabStrip1 As Telerik.Web.UI.RadTabStrip
    ''' <summary>
    ''' Filled by QuerySites on first load and then disabled, so the list is shown but the choice
    ''' cannot change.
    ''' </summary>
    Protected WithEvents Sites As Telerik.Web.UI.RadComboBox
    Protected WithEvents Label9 As System.Web.UI.WebControls.Label
    Protected WithEvents SearchTextBox As System.Web.UI.WebControls.TextBox
    Protected WithEvents SearchButton As System.Web.UI.WebControls.ImageButton
    Protected WithEvents SearchForRadioButton As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents VertSpacingImage1 As System.Web.UI.WebControls.Image
    Protected WithEvents ViewDetailsButton As System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' Candidates for granting: search hits for users or groups, plus the "* All Users and Security
    ''' Groups" entry whenever that entry is not already granted.
    ''' </summary>
    Protected WithEvents SearchResultsListBox As Telerik.Web.UI.RadListBox
    Protected WithEvents RadAjaxPanel1 As Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents GrantButton As Telerik.Web.UI.RadButton
    Protected WithEvents RevokeButton As Telerik.Web.UI.RadButton
    ''' <summary>
    ''' Working set of grants that the user edits with Grant and Revoke. Save treats its contents as
    ''' the intended final state.
    ''' </summary>
    Protected WithEvents PermissionsListBox As Telerik.Web.UI.RadListBox
    Protected WithEvents RadAjaxPanel2 As Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents AccessPermissionsPage As Telerik.Web.UI.RadPageView
    Protected WithEvents RadMultiPage1 As Telerik.Web.UI.RadMultiPage
    Protected WithEvents StatusLabel As System.Web.UI.WebControls.Label
    Protected WithEvents SaveButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents CancelButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents NormalProcessing As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents loadingImage1 As System.Web.UI.WebControls.Image
    Protected WithEvents RadAjaxLoadingPanel1 As Telerik.Web.UI.RadAjaxLoadingPanel
    Protected WithEvents loadingImage2 As System.Web.UI.WebControls.Image
    Protected WithEvents RadAjaxLoadingPanel2 As Telerik.Web.UI.RadAjaxLoadingPanel
    ''' <summary>
    ''' Snapshot of the grants as read from the database. It is filled only on first load, so its
    ''' items must survive postbacks through the control's own state for Save to compare against
    ''' them. Its items carry only the UserID and SecurityGroupID attributes that Save passes on.
    ''' </summary>
    Protected WithEvents Hidden_PermissionsListBox As Telerik.Web.UI.RadListBox
    Protected WithEvents MainPanel As Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Runs its setup only on the first request, because postbacks keep list contents through
    ''' control state. Session("FolderHostID") is set first because both permission queries read it.
    ''' Each of the three later checks can disable Save on its own, and any one is enough.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            Passwordstate.Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)
            litHead.Text = System.Environment.NewLine & Passwordstate.Common.ReturnCSSStyling()

            ' Arriving from the hosts navigation tree, the folder comes from the query string.
            ' Otherwise it comes from Session("HostID"), which Cancel and Save set back to this
            ' folder before redirecting.
            If Request.QueryString("NavigatedFrom") = "HostsNavTree" Then
                Session("FolderHostID") = Request.QueryString("HostID")
            Else
                Session("FolderHostID") = Session("HostID")
            End If

            QueryHostFolderPermissions()

            QueryIfPermissionsPropagatingToThisFolder()
            ' Disabling also clears OnClientClick, so the link's client script no longer runs. The
            ' tooltip tells the user why the link is off.
            If Session("InheritingPermissionsFromParentFolder") = "True" Then
                SaveButton.Enabled = False
                SaveButton.OnClientClick = Nothing
                SaveButton.ToolTip = "This Folder has it's permissions propagated to it from a parent Folder."
                SaveButton.CssClass = "stLink2_Disabled"
            End If

            ' The session flag is set outside this page. Only the exact value "False" disables
            ' saving.
            If Session("HostFolderPermissions") = "False" Then
                SaveButton.Enabled = False
                SaveButton.ToolTip = "You have not been give permission to manage permissions on Folders."
                SaveButton.OnClientClick = Nothing
                SaveButton.CssClass = "stLink2_Disabled"
            End If

            QuerySites()
            Sites.Enabled = False

            ' Same disabling as above, but no tooltip is set for this case.
            If Session("PassiveNode") = True Then
                SaveButton.Enabled = False
                SaveButton.OnClientClick = Nothing
                SaveButton.CssClass = "stLink2_Disabled"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the site combo box. Each site row is appended in the order returned, and then
    ''' "Internal" with value "0" is inserted at index 0. For example, rows A and B give Internal,
    ''' A, B.
    ''' </summary>
    Public Sub QuerySites()
        Dim dtSiteLocation As DataTable = Passwordstate.SiteLocation.QuerySiteLocations(New String() {""})

        Dim intSitesComboBoxEntry As Integer = 0
        Dim drItem As DataRow
        Dim rcbItem As RadComboBoxItem
        For Each drItem In dtSiteLocation.Rows
            rcbItem = New RadComboBoxItem
            rcbItem.Text = drItem("SiteLocation").ToString
            rcbItem.Value = drItem("SiteID")
            ' The index grows by one each time, so this insertion amounts to an append in row
            ' order.
            Sites.Items.Insert(intSitesComboBoxEntry, rcbItem)

            intSitesComboBoxEntry = intSitesComboBoxEntry + 1
        Next
        dtSiteLocation.Dispose()

        'add "internal" option
        Dim rcbInternalItem As New RadComboBoxItem
        rcbInternalItem.Text = "Internal"
        rcbInternalItem.Value = "0"
        ' Inserted after the loop at position 0, so it always ends up first whatever the sites
        ' returned.
        Sites.Items.Insert(0, rcbInternalItem)

        Sites.DataBind()
    End Sub

    ''' <summary>
    ''' Clears the old candidates, then runs the user or group search depending on the radio choice.
    ''' Each search puts the "All Users" entry back if it is not already granted.
    ''' </summary>
    Protected Sub SearchButton_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles SearchButton.Click
        SearchResultsListBox.Items.Clear()

        If SearchForRadioButton.SelectedValue = "User" Then
            QueryUserAccounts("SearchResultsListBox")
        Else
            QuerySecurityGroups()
        End If
    End Sub

    ''' <summary>
    ''' Sets Session("InheritingPermissionsFromParentFolder"), which Page_Load reads to lock the
    ''' Save link. FolderHostID must convert with CInt, or the call raises an error.
    ''' </summary>
    Public Sub QueryIfPermissionsPropagatingToThisFolder()
        ' this is just a check in place in case someone tries to manually change the URL from Saved to Cancelled, and they trick the page into thinking it's not inherting parent folder permissions
        Session("InheritingPermissionsFromParentFolder") = False

        Dim dtParentFolder As New DataTable
        ' When several rows come back, the loop below leaves the last row's PropagatePermissions
        ' value in the session.
        dtParentFolder = Passwordstate.Host.QueryParentFolderPropagatingPermissions(CInt(Session("FolderHostID")), False)
        Dim drParentFolder As DataRow

        ' With no rows the flag stays False, as reset above, so saving stays allowed.
        If dtParentFolder.Rows.Count = 0 Then
            'Nothing here for now
        Else
            For Each drParentFolder In dtParentFolder.Rows
                Session("InheritingPermissionsFromParentFolder") = drParentFolder("PropagatePermissions")
            Next
        End If
        dtParentFolder.Dispose()

    End Sub

    ''' <summary>
    ''' Loads the folder's current grants. Each row becomes two matching items: one in
    ''' PermissionsListBox with an icon and tooltip for display, and one in
    ''' Hidden_PermissionsListBox that holds only the attributes Save needs. The UserID column picks
    ''' the kind: empty means a security group, "0" means all users and groups, and anything else is
    ''' a single user account.
    ''' </summary>
    Public Sub QueryHostFolderPermissions()
        Dim strInternetSiteID As String = ""
        Dim strExternalSiteID As String = ""
        Dim dtHostFolder As New DataTable
        Dim bolRecordsFound As Boolean = False
        ' FolderHostID must already be in the session. Page_Load sets it just before this call.
        dtHostFolder = Passwordstate.Host.QueryHostFolderPermissions(CStr(Session("FolderHostID")))
        Dim drHostFolder As DataRow

        If dtHostFolder.Rows.Count = 0 Then
            'Nothing here for now
        Else
            For Each drHostFolder In dtHostFolder.Rows
                bolRecordsFound = True

                ' An empty UserID marks a security-group grant. The item Value is then the group
                ' ID, and the UserID attribute is empty, so Save's add and remove calls receive
                ' only a group ID.
                If drHostFolder("UserID").ToString = "" Then
                    'this Host has Permissions on a Security Group
                    Dim PermissionsSecurityGroupListBoxItem As New RadListBoxItem(drHostFolder("UserSecurityGroup").ToString, drHostFolder("SecurityGroupID").ToString)
                    Dim HiddenPermissionsSecurityGroupListBoxItem As New RadListBoxItem(drHostFolder("UserSecurityGroup").ToString, drHostFolder("SecurityGroupID").ToString)
                    ' The stored AD flag is compared with the text "1" here. The group search
                    ' below compares its own flag with "True".
                    If drHostFolder("ADSecurityGroup").ToString = "1" Then
                        PermissionsSecurityGroupListBoxItem.ImageUrl = "~/images/securitygroups_12x12.png"
                        PermissionsSecurityGroupListBoxItem.ToolTip = "Active Directory Security Group"
                        PermissionsSecurityGroupListBoxItem.Attributes.Add("UserID", "")
                        PermissionsSecurityGroupListBoxItem.Attributes.Add("SecurityGroupID", drHostFolder("SecurityGroupID"))
                        PermissionsSecurityGroupListBoxItem.Attributes.Add("MemberType", "Active Directory Security Group")

                        HiddenPermissionsSecurityGroupListBoxItem.Attributes.Add("UserID", "")
                        HiddenPermissionsSecurityGroupListBoxItem.Attributes.Add("SecurityGroupID", drHostFolder("SecurityGroupID"))
                        HiddenPermissionsSecurityGroupListBoxItem.Attributes.Add("MemberType", "Active Directory Security Group")

                    Else
                        PermissionsSecurityGroupListBoxItem.ImageUrl = "~/images/securitygroupslocal_12x12.png"
                        PermissionsSecurityGroupListBoxItem.ToolTip = "Local Security Group"
                        PermissionsSecurityGroupListBoxItem.Attributes.Add("UserID", "")
                        PermissionsSecurityGroupListBoxItem.Attributes.Add("SecurityGroupID", drHostFolder("SecurityGroupID"))
                        PermissionsSecurityGroupListBoxItem.Attributes.Add("MemberType", "Local Security Group")

                        HiddenPermissionsSecurityGroupListBoxItem.Attributes.Add("UserID", "")
                        HiddenPermissionsSecurityGroupListBoxItem.Attributes.Add("SecurityGroupID", drHostFolder("SecurityGroupID"))
                        HiddenPermissionsSecurityGroupListBoxItem.Attributes.Add("MemberType", "Local Security Group")

                    End If
                    PermissionsListBox.Items.Add(PermissionsSecurityGroupListBoxItem)
                    Hidden_PermissionsListBox.Items.Add(HiddenPermissionsSecurityGroupListBoxItem)

                ElseIf drHostFolder("UserID").ToString = "0" Then
                    'this Host has Permissions on *All User and Security Groups
                    Dim PermissionsAllUsersListBoxItem As New RadListBoxItem("* All Users and Security Groups", "0")
                    Dim HiddenPermissionsAllUsersListBoxItem As New RadListBoxItem("* All Users and Security Groups", "0")
                    PermissionsAllUsersListBoxItem.ImageUrl = "~/images/allusers_12x12.png"
                    PermissionsAllUsersListBoxItem.ToolTip = "All Users and Security Groups"
                    PermissionsAllUsersListBoxItem.Attributes.Add("UserID", "0")
                    PermissionsAllUsersListBoxItem.Attributes.Add("SecurityGroupID", "0")

                    HiddenPermissionsAllUsersListBoxItem.Attributes.Add("UserID", "0")
                    HiddenPermissionsAllUsersListBoxItem.Attributes.Add("SecurityGroupID", "0")

                    PermissionsListBox.Items.Add(PermissionsAllUsersListBoxItem)
                    Hidden_PermissionsListBox.Items.Add(HiddenPermissionsAllUsersListBoxItem)

                Else
                    'the Host has a Permissions on a specific user account
                    Dim PermissionsUserListBoxItem As New RadListBoxItem(drHostFolder("UserSecurityGroup").ToString, drHostFolder("UserID").ToString)
                    Dim HiddenPermissionsUserListBoxItem As New RadListBoxItem(drHostFolder("UserSecurityGroup").ToString, drHostFolder("UserID").ToString)
                    PermissionsUserListBoxItem.ImageUrl = "~/images/useraccount_12x12.png"
                    PermissionsUserListBoxItem.ToolTip = drHostFolder("UserSecurityGroup").ToString & " (" & drHostFolder("UserID").ToString & ")"
                    PermissionsUserListBoxItem.Attributes.Add("UserID", drHostFolder("UserID").ToString)
                    PermissionsUserListBoxItem.Attributes.Add("SecurityGroupID", "")

                    HiddenPermissionsUserListBoxItem.Attributes.Add("UserID", drHostFolder("UserID").ToString)
                    HiddenPermissionsUserListBoxItem.Attributes.Add("SecurityGroupID", "")

                    PermissionsListBox.Items.Add(PermissionsUserListBoxItem)
                    Hidden_PermissionsListBox.Items.Add(HiddenPermissionsUserListBoxItem)

                End If
            Next

            ' PermissionsListBox has just been filled, so this check sees the loaded grants. The
            ' all-users entry is offered as a candidate only when it was not among them.
            Dim myRadListBoxItem1 As New RadListBoxItem("* All Users and Security Groups", "0")
            If AllUsersHavePermissions() = False Then
                myRadListBoxItem1.ImageUrl = "~/images/allusers_12x12.png"
                myRadListBoxItem1.ToolTip = "All Users and Security Groups"
                myRadListBoxItem1.Attributes.Add("UserID", "0")
                myRadListBoxItem1.Attributes.Add("SecurityGroupID", "0")
                SearchResultsListBox.Items.Add(myRadListBoxItem1)
            End If

        End If
        dtHostFolder.Dispose()

        ' With no grant rows, both permission lists stay empty, and the all-users entry is placed
        ' among the candidates so it can be granted.
        If bolRecordsFound = False Then
            'If the Host is not associated with a specific User or Security Group, then it's granted to everyone
            Dim myRadListBoxItem As New RadListBoxItem("* All Users and Security Groups", "0")
            myRadListBoxItem.ImageUrl = "~/images/allusers_12x12.png"
            myRadListBoxItem.ToolTip = "All Users and Security Groups"
            myRadListBoxItem.Attributes.Add("UserID", "0")
            myRadListBoxItem.Attributes.Add("SecurityGroupID", "0")
            SearchResultsListBox.Items.Add(myRadListBoxItem)
        End If

    End Sub

    ''' <summary>
    ''' Does nothing when the search box is empty. "*" becomes an empty first-name filter. Only rows
    ''' whose SiteID is "0" are listed, and only those count as found. For example, "*" returning
    ''' three users, two of them at SiteID "0", lists two users plus the all-users entry if it is
    ''' not already granted.
    ''' </summary>
    Public Sub QueryUserAccounts(ByVal strSearchResultsListBox As String)
        Dim strFirstName As String = ""
        Dim strSurname As String = ""
        Dim dtUserAccounts As New DataTable
        Dim bolRecordsFound As Boolean = False
        If SearchTextBox.Text <> "" Then

            ' The all-users candidate goes in before the search hits, so it sits at the top until
            ' the list is sorted.
            Dim myRadListBoxItem1 As New RadListBoxItem("* All Users and Security Groups", "0")
            If AllUsersHavePermissions() = False Then
                myRadListBoxItem1.ImageUrl = "~/images/allusers_12x12.png"
                myRadListBoxItem1.ToolTip = "All Users and Security Groups"
                myRadListBoxItem1.Attributes.Add("UserID", "0")
                myRadListBoxItem1.Attributes.Add("SecurityGroupID", "0")
                SearchResultsListBox.Items.Add(myRadListBoxItem1)
            End If

            If SearchTextBox.Text = "*" Then
                strFirstName = ""
            Else
                strFirstName = SearchTextBox.Text
            End If

            dtUserAccounts = Passwordstate.User.SearchForUsers(strFirstName, False, True)
            Dim drUserAccounts As DataRow
            If dtUserAccounts.Rows.Count = 0 Then
                'do nothing for now
            Else
                For Each drUserAccounts In dtUserAccounts.Rows
                    If drUserAccounts("SiteID") = "0" Then
                        bolRecordsFound = True
                        ' The display text is the first name and surname joined by a space. The
                        ' item Value is the user ID, which Save compares against the other list.
                        Dim myRadListBoxItem As New RadListBoxItem(drUserAccounts("FirstName").ToString & " " & drUserAccounts("Surname").ToString, drUserAccounts("UserID").ToString)
                        myRadListBoxItem.ImageUrl = "~/images/useraccount_12x12.png"
                        myRadListBoxItem.ToolTip = drUserAccounts("FirstName").ToString & " " & drUserAccounts("Surname").ToString & " (" & drUserAccounts("UserID").ToString & ")"
                        myRadListBoxItem.Attributes.Add("UserID", drUserAccounts("UserID").ToString)
                        myRadListBoxItem.Attributes.Add("SecurityGroupID", "")
                        SearchResultsListBox.Items.Add(myRadListBoxItem)
                    End If
                Next
            End If
            dtUserAccounts.Dispose()

            ' The message appears when no row passes the SiteID filter, even if the search itself
            ' returned rows.
            If bolRecordsFound = False Then StatusLabel.Text = "Status: No user details found"
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the user search, applied to security groups: an empty box does nothing, "*"
    ''' becomes an empty name filter, and only rows with SiteID "0" are listed and counted. Each hit
    ''' carries a MemberType attribute that says whether it is an AD group or a local group.
    ''' </summary>
    Public Sub QuerySecurityGroups()
        If SearchTextBox.Text <> "" Then
            Dim strSecurityGroupName As String = ""
            Dim strSecurityGroupDescription As String = ""
            Dim dtSecurityGroups As New DataTable
            Dim bolRecordsFound As Boolean = False

            If SearchTextBox.Text = "*" Then
                strSecurityGroupName = ""
            Else
                strSecurityGroupName = SearchTextBox.Text
            End If

            Dim myRadListBoxItem1 As New RadListBoxItem("* All Users and Security Groups", "0")
            If AllUsersHavePermissions() = False Then
                myRadListBoxItem1.ImageUrl = "~/images/allusers_12x12.png"
                myRadListBoxItem1.ToolTip = "All Users and Security Groups"
                myRadListBoxItem1.Attributes.Add("UserID", "0")
                myRadListBoxItem1.Attributes.Add("SecurityGroupID", "0")
                SearchResultsListBox.Items.Add(myRadListBoxItem1)
            End If

            dtSecurityGroups = Passwordstate.SecurityGroup.SearchForSecurityGroups(strSecurityGroupName, False)
            Dim drSecurityGroups As DataRow
            If dtSecurityGroups.Rows.Count = 0 Then
                'do nothing  
            Else
                For Each drSecurityGroups In dtSecurityGroups.Rows
                    If drSecurityGroups("SiteID") = "0" Then
                        bolRecordsFound = True
                        Dim myRadListBoxItem As New RadListBoxItem(drSecurityGroups("SecurityGroupName").ToString, drSecurityGroups("SecurityGroupID").ToString)
                        ' This search's AD flag is compared with the text "True". The permissions
                        ' load above compares its flag with "1".
                        If drSecurityGroups("ADSecurityGroup").ToString = "True" Then
                            myRadListBoxItem.ImageUrl = "~/images/securitygroups_12x12.png"
                            myRadListBoxItem.ToolTip = "Active Directory Security Group"
                            myRadListBoxItem.Attributes.Add("UserID", "")
                            ' The item Value and this attribute both hold the group ID.
                            ' SecurityGroupID is what gets stored when the user asks to view
                            ' details.
                            myRadListBoxItem.Attributes.Add("SecurityGroupID", drSecurityGroups("SecurityGroupID"))
                            myRadListBoxItem.Attributes.Add("MemberType", "Active Directory Security Group")
                        Else
                            myRadListBoxItem.ImageUrl = "~/images/securitygroupslocal_12x12.png"
                            myRadListBoxItem.ToolTip = "Local Security Group"
                            myRadListBoxItem.Attributes.Add("UserID", "")
                            myRadListBoxItem.Attributes.Add("SecurityGroupID", drSecurityGroups("SecurityGroupID"))
                            myRadListBoxItem.Attributes.Add("MemberType", "Local Security Group")
                        End If

                        SearchResultsListBox.Items.Add(myRadListBoxItem)
                    End If
                Next
            End If
            dtSecurityGroups.Dispose()

            If bolRecordsFound = False Then StatusLabel.Text = "Status: No Security Group found"
        End If

    End Sub

    ''' <summary>
    ''' Stores only the selected item's SecurityGroupID attribute in the session. That is empty for
    ''' a user item and "0" for the all-users entry. Nothing happens when no item is selected.
    ''' </summary>
    Protected Sub ViewDetailsButton_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ViewDetailsButton.Click
        If SearchResultsListBox.SelectedItem IsNot Nothing Then Session("SecurityGroupID") = SearchResultsListBox.SelectedItem.Attributes("SecurityGroupID")
    End Sub

    ''' <summary>
    ''' Switching between users and groups throws away the current candidates. The view-details
    ''' button is enabled, with its matching icon, only in group mode. The all-users candidate is
    ''' then added back if it is not granted.
    ''' </summary>
    Protected Sub SearchForRadioButton_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SearchForRadioButton.SelectedIndexChanged
        SearchResultsListBox.Items.Clear()

        If SearchForRadioButton.SelectedValue = "User" Then
            ViewDetailsButton.Enabled = False
            ViewDetailsButton.ImageUrl = "~/images/grey-view-members-16.png"
        Else
            ViewDetailsButton.Enabled = True
            ViewDetailsButton.ImageUrl = "~/images/black-view-members-16.png"
        End If

        Dim myRadListBoxItem1 As New RadListBoxItem("* All Users and Security Groups", "0")
        If AllUsersHavePermissions() = False Then
            myRadListBoxItem1.ImageUrl = "~/images/allusers_12x12.png"
            myRadListBoxItem1.ToolTip = "All Users and Security Groups"
            myRadListBoxItem1.Attributes.Add("UserID", "0")
            myRadListBoxItem1.Attributes.Add("SecurityGroupID", "0")
            SearchResultsListBox.Items.Add(myRadListBoxItem1)
        End If

    End Sub

    ''' <summary>
    ''' Walks the candidate list from the end to the start. For each selected position, the list's
    ''' SelectedItem is added to the grants. When that item is the all-users entry, the grants are
    ''' cleared first so it stands alone. Sorting and clearing the selection afterwards leave the
    ''' grant list ordered, with nothing selected.
    ''' </summary>
    Protected Sub GrantButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles GrantButton.Click
        For i As Integer = Me.SearchResultsListBox.Items.Count - 1 To 0 Step -1
            If SearchResultsListBox.Items(i).Selected Then
                ' The all-users entry is recognised by its exact display text, the same test
                ' AllUsersHavePermissions uses.
                If SearchResultsListBox.SelectedItem.Text = "* All Users and Security Groups" Then
                    ' Clear first
                    PermissionsListBox.Items.Clear()
                    PermissionsListBox.Items.Add(Me.SearchResultsListBox.SelectedItem)
                Else
                    PermissionsListBox.Items.Add(Me.SearchResultsListBox.SelectedItem)
                End If
            End If
        Next
        PermissionsListBox.SortItems()
        PermissionsListBox.ClearSelection()
    End Sub

    ''' <summary>
    ''' Mirrors Grant: for each selected position in the grant list, that list's SelectedItem is
    ''' added back to the candidates, which are then sorted and deselected.
    ''' </summary>
    Protected Sub RevokeButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RevokeButton.Click
        For i As Integer = Me.PermissionsListBox.Items.Count - 1 To 0 Step -1
            If PermissionsListBox.Items(i).Selected Then
                SearchResultsListBox.Items.Add(Me.PermissionsListBox.SelectedItem)
            End If
        Next
        SearchResultsListBox.SortItems()
        SearchResultsListBox.ClearSelection()
    End Sub

    ''' <summary>
    ''' True when any grant's display text exactly equals "* All Users and Security Groups". The
    ''' loop does not stop early, so the result is the same whichever match comes first. An empty
    ''' list returns False.
    ''' </summary>
    Public Function AllUsersHavePermissions() As Boolean
        Dim bolAllUsersHavePermissons As Boolean = False
        For i As Integer = Me.PermissionsListBox.Items.Count - 1 To 0 Step -1
            If PermissionsListBox.Items(i).Text = "* All Users and Security Groups" Then
                bolAllUsersHavePermissons = True
            End If
        Next
        Return bolAllUsersHavePermissons
    End Function

    ''' <summary>
    ''' Discards all edits. Restoring Session("HostID") makes folder.aspx open the same folder that
    ''' this page edited.
    ''' </summary>
    Protected Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Session("HostID") = Session("FolderHostID")
        Response.Redirect("folder.aspx")
    End Sub

    ''' <summary>
    ''' Applies the edits as a difference between the snapshot and the working list, matched by item
    ''' Value. For example, snapshot {5, 7} and working list {7, 9} remove 5, add 9, and leave 7
    ''' untouched. Removals run before additions.
    ''' </summary>
    Protected Sub SaveButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveButton.Click

        ' See if we need to remove any Host Folder permissions 
        Dim iRemovePermissions As Integer
        For iRemovePermissions = Me.Hidden_PermissionsListBox.Items.Count - 1 To 0 Step -1
            Dim bolStillGranted As Boolean = ListBoxContains(Me.PermissionsListBox, Me.Hidden_PermissionsListBox.Items(iRemovePermissions).Value)
            ' The stored grant is identified by the item's SecurityGroupID and UserID attributes,
            ' not by its display text.
            If bolStillGranted = False Then Passwordstate.Host.RemoveHostFolderPermissions(CStr(Session("FolderHostID")), Me.Hidden_PermissionsListBox.Items(iRemovePermissions).Attributes("SecurityGroupID"), Me.Hidden_PermissionsListBox.Items(iRemovePermissions).Attributes("UserID"))
        Next

        ' See if we need to add any new Host Folder permissions 
        Dim iAddPermissions As Integer
        For iAddPermissions = Me.PermissionsListBox.Items.Count - 1 To 0 Step -1
            Dim bolAlreadyGranted As Boolean = ListBoxContains(Me.Hidden_PermissionsListBox, Me.PermissionsListBox.Items(iAddPermissions).Value)
            If bolAlreadyGranted = False Then Passwordstate.Host.AddHostFolderPermissions(CStr(Session("FolderHostID")), Me.PermissionsListBox.Items(iAddPermissions).Attributes("SecurityGroupID"), Me.PermissionsListBox.Items(iAddPermissions).Attributes("UserID"))
        Next


        ' The session flag is set outside this page. When it is "True", the same add and remove
        ' difference is repeated for every nested folder.
        If Session("PropagatePermissions") = "True" Then

            Dim dtHostNestedFolders As New DataTable
            dtHostNestedFolders = Passwordstate.Host.QueryNestedHostFolders(CStr(Session("FolderHostID")))
            Dim drHostNestedFolders As DataRow

            ' Each child gets the difference computed for this folder, measured against this
            ' folder's original snapshot and not against the child's own grants.
            For Each drHostNestedFolders In dtHostNestedFolders.Rows
                Dim iChildFolderRemovePermissions As Integer
                For iChildFolderRemovePermissions = Me.Hidden_PermissionsListBox.Items.Count - 1 To 0 Step -1
                    Dim bolStillGranted As Boolean = ListBoxContains(Me.PermissionsListBox, Me.Hidden_PermissionsListBox.Items(iChildFolderRemovePermissions).Value)
                    If bolStillGranted = False Then Passwordstate.Host.RemoveHostFolderPermissions(CStr(drHostNestedFolders("HostID")), Me.Hidden_PermissionsListBox.Items(iChildFolderRemovePermissions).Attributes("SecurityGroupID"), Me.Hidden_PermissionsListBox.Items(iChildFolderRemovePermissions).Attributes("UserID"))
                Next

                ' See if we need to add any new Host Folder permissions to it's child folders
                Dim iChildFolderAddPermissions As Integer
                For iChildFolderAddPermissions = Me.PermissionsListBox.Items.Count - 1 To 0 Step -1
                    Dim bolAlreadyGranted As Boolean = ListBoxContains(Me.Hidden_PermissionsListBox, Me.PermissionsListBox.Items(iChildFolderAddPermissions).Value)
                    If bolAlreadyGranted = False Then Passwordstate.Host.AddHostFolderPermissions(CStr(drHostNestedFolders("HostID")), Me.PermissionsListBox.Items(iChildFolderAddPermissions).Attributes("SecurityGroupID"), Me.PermissionsListBox.Items(iChildFolderAddPermissions).Attributes("UserID"))
                Next
            Next

        End If

        ' As with Cancel, the folder ID is put back into HostID so that folder.aspx reopens this
        ' folder after saving.
        Session("HostID") = Session("FolderHostID")
        Response.Redirect("folder.aspx")
    End Sub

    ''' <summary>
    ''' Linear scan comparing item Value, which is a user ID, group ID or "0", against strValue.
    ''' Every item is checked, and an empty list returns False.
    ''' </summary>
    Protected Function ListBoxContains(ByVal myRadListBox As Telerik.Web.UI.RadListBox, ByVal strValue As String) As Boolean
        Dim bolFound As Boolean = False
        Dim n As Integer = 0
        For n = 0 To myRadListBox.Items.Count - 1
            If myRadListBox.Items(n).Value = strValue Then
                bolFound = True
            End If
        Next
        Return bolFound
    End Function

End Class
