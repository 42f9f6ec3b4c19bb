<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PermissionsPageTests
    Private Const AllUsers As String = "* All Users and Security Groups"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a Browser that has reloaded
    ''' the schema and sample data and signed in as jsmith with folder rights. Because the tests
    ''' share one database, the assembly turns off parallel tests.
    ''' </summary>
    Private ReadOnly Browser As New Browser()

    Private Sub OpenFolder(hostID As Integer)
        Browser.Open("folder.aspx?HostID=" & hostID)
        ' Follows the permissions link that folder.aspx renders, decoding &amp; back to & before
        ' requesting it.
        Browser.Open(Net.WebUtility.HtmlDecode(Text.RegularExpressions.Regex.Match(Browser.Html, "href=""(viewpermissions[^""]*)""").Groups(1).Value))
    End Sub

    Private Sub Search(searchFor As String, text As String)
        ' Searching users needs no switch. Any other choice is posted with __EVENTTARGET naming
        ' the list's second button, index 1, as the postback source.
        If searchFor <> "User" Then Browser.PostBack("SearchForRadioButton=" & searchFor, "__EVENTTARGET=SearchForRadioButton_1")
        ' An image button's click posts as name.x and name.y coordinates, which is how the search
        ' button is pressed here.
        Browser.PostBack("SearchTextBox=" & text, "SearchButton.x=1", "SearchButton.y=1")
    End Sub

    <Fact>
    Public Sub OpenListsTheFoldersPermissionsAndSites()
        Browser.Open("viewpermissions.aspx?NavigatedFrom=HostsNavTree&HostID=1")
        Assert.Equal({"John Smith", "Domain Admins", "Helpdesk"}, Browser.Items("PermissionsListBox"))
        ' Folder 1 lacks the all-users permission, so that entry is the only one offered before
        ' any search.
        Assert.Equal({AllUsers}, Browser.Items("SearchResultsListBox"))
        Assert.Matches("title=""Active Directory Security Group"">\s*Domain Admins", Browser.Html)
        Assert.Equal({"Internal", "Brisbane", "London"}, Browser.Items("Sites"))
        Assert.Contains("disabled", Browser.Tag("Sites"))
        ' The closing quote makes this match only the enabled class, not stLink2_Disabled.
        Assert.Contains("class=""stLink2""", Browser.Tag("SaveButton"))
    End Sub

    <Fact>
    Public Sub OpenFromTheSessionsFolderOffersNoAllUsersWhenAllUsersHoldIt()
        Browser.Open("folder.aspx?HostID=4")
        Browser.Open("viewpermissions.aspx")
        Assert.Equal({AllUsers}, Browser.Items("PermissionsListBox"))
        Assert.Empty(Browser.Items("SearchResultsListBox"))
    End Sub

    ''' <summary>
    ''' Each row gives the sign-in form, the folder, and whether Save is expected to be disabled.
    ''' Without HostFolderPermissions the sign-in stores "False". Folder 2 is nested under
    ''' propagating folder 1, while folder 3 is expected to stay editable.
    ''' </summary>
    <Theory>
    <InlineData("UserID=jsmith&HostFolderPermissions=on", 2, True)>
    <InlineData("UserID=jsmith", 1, True)>
    <InlineData("UserID=jsmith&HostFolderPermissions=on&PassiveNode=on", 1, True)>
    <InlineData("UserID=jsmith&HostFolderPermissions=on", 3, False)>
    Public Sub SaveIsLockedByAPropagatingParentTheRightOrAPassiveNode(signIn As String, hostID As Integer, locked As Boolean)
        Dim browser As New Browser(signIn)
        browser.Open("viewpermissions.aspx?NavigatedFrom=HostsNavTree&HostID=" & hostID)
        Assert.Equal(locked, browser.Tag("SaveButton").Contains("stLink2_Disabled"))
    End Sub

    <Fact>
    Public Sub SearchUsersFindsEnabledInternalAccountsOnly()
        OpenFolder(1)
        Search("User", "*")
        Assert.Equal({AllUsers, "John Smith", "Mary Jones", "Paul White"}, Browser.Items("SearchResultsListBox"))
    End Sub

    <Fact>
    Public Sub SearchGroupsFindsInternalGroupsAndTellsADFromLocal()
        OpenFolder(5)
        Search("SecurityGroup", "*")
        Assert.Equal({AllUsers, "Domain Admins", "Helpdesk", "Network Team"}, Browser.Items("SearchResultsListBox"))
        Assert.Matches("title=""Active Directory Security Group"">\s*Domain Admins", Browser.Html)
        Assert.Matches("title=""Local Security Group"">\s*Helpdesk", Browser.Html)
    End Sub

    <Theory>
    <InlineData("User", "", "", 0)>
    <InlineData("User", "nobody", "Status: No user details found", 1)>
    <InlineData("SecurityGroup", "nobody", "Status: No Security Group found", 1)>
    Public Sub SearchWithNothingFoundOrNothingTyped(searchFor As String, text As String, status As String, results As Integer)
        OpenFolder(1)
        Search(searchFor, text)
        ' Tag captures up to the first "<" after the label's opening tag, so a blank status ends
        ' in "><", and "nobody" ends in ">Status: No user details found<".
        Assert.EndsWith(">" & status & "<", Browser.Tag("StatusLabel"))
        Assert.Equal(results, Browser.Items("SearchResultsListBox").Length)
    End Sub

    <Fact>
    Public Sub SwitchingSearchClearsResultsAndTurnsViewDetailsOnForGroupsOnly()
        OpenFolder(1)
        Search("User", "*")
        Browser.PostBack("SearchForRadioButton=SecurityGroup", "__EVENTTARGET=SearchForRadioButton_1")
        Assert.Equal({AllUsers}, Browser.Items("SearchResultsListBox"))
        ' aspNetDisabled is the class ASP.NET puts on a disabled web control.
        Assert.DoesNotContain("aspNetDisabled", Browser.Tag("ViewDetailsButton"))
        Browser.PostBack("SearchForRadioButton=User", "__EVENTTARGET=SearchForRadioButton_0")
        Assert.Contains("aspNetDisabled", Browser.Tag("ViewDetailsButton"))
    End Sub

    <Fact>
    Public Sub ViewDetailsOfASelectedGroupOrOfNone()
        OpenFolder(1)
        Search("SecurityGroup", "Help")
        ' With nothing selected this postback must still succeed, since Send asserts a success
        ' status on every response.
        Browser.PostBack("ViewDetailsButton.x=1", "ViewDetailsButton.y=1")
        Browser.PostBack("SearchResultsListBox=Helpdesk", "ViewDetailsButton.x=1", "ViewDetailsButton.y=1")
        Assert.Equal({AllUsers, "Helpdesk"}, Browser.Items("SearchResultsListBox"))
    End Sub

    <Fact>
    Public Sub GrantMovesTheSelectedResultsIntoPermissions()
        OpenFolder(1)
        Search("User", "*")
        ' Two fields with one name select two items, and PostBack turns each text into that
        ' option's index.
        Browser.PostBack("SearchResultsListBox=Mary Jones", "SearchResultsListBox=Paul White", "GrantButton=Grant")
        ' Grant is expected to leave the list sorted by text, unlike the opening order.
        Assert.Equal({"Domain Admins", "Helpdesk", "John Smith", "Mary Jones", "Paul White"}, Browser.Items("PermissionsListBox"))
        Assert.Equal({AllUsers, "John Smith"}, Browser.Items("SearchResultsListBox"))
    End Sub

    <Fact>
    Public Sub GrantOfAllUsersReplacesThePermissions()
        OpenFolder(1)
        Browser.PostBack("SearchResultsListBox=" & AllUsers, "GrantButton=Grant")
        Assert.Equal({AllUsers}, Browser.Items("PermissionsListBox"))
    End Sub

    <Fact>
    Public Sub RevokeMovesTheSelectedPermissionsIntoTheResults()
        OpenFolder(1)
        Browser.PostBack("PermissionsListBox=Helpdesk", "RevokeButton=Revoke")
        Assert.Equal({"John Smith", "Domain Admins"}, Browser.Items("PermissionsListBox"))
        Assert.Equal({AllUsers, "Helpdesk"}, Browser.Items("SearchResultsListBox"))
    End Sub

    <Fact>
    Public Sub SaveRemovesAndAddsOnTheFolderAndEveryNestedFolder()
        OpenFolder(1)
        Browser.PostBack("PermissionsListBox=Helpdesk", "RevokeButton=Revoke")
        Search("User", "Mary")
        Browser.PostBack("SearchResultsListBox=Mary Jones", "GrantButton=Grant")
        ' Save is pressed by naming it in __EVENTTARGET, as a postback from a link does.
        Browser.PostBack("__EVENTTARGET=SaveButton")
        Assert.Equal("/folder.aspx", Browser.Url.AbsolutePath)
        For Each hostID In {1, 2, 3}
            ' Rows are SecurityGroupID|UserID, sorted by group descending, then by user. "1|" is a
            ' group row, whose UserID is "", and jsmith is kept beside the added mjones on folder
            ' 1 and on nested folders 2 and 3 alike.
            Assert.Equal({"1|", "|jsmith", "|mjones"}, Browser.Query("SELECT SecurityGroupID, UserID FROM HostFolderPermissions WHERE HostID = " & hostID & " ORDER BY 1 DESC, 2"))
        Next
    End Sub

    <Fact>
    Public Sub SaveLeavesNestedFoldersAloneWhenTheFolderDoesNotPropagate()
        OpenFolder(4)
        Search("User", "Paul")
        Browser.PostBack("SearchResultsListBox=Paul White", "GrantButton=Grant")
        Browser.PostBack("__EVENTTARGET=SaveButton")
        ' Rows are HostID|SecurityGroupID|UserID: "4|0|0" is the all-users row, kept alongside the
        ' new pwhite row, while folder 5 still holds only mjones.
        Assert.Equal({"4|0|0", "4||pwhite"}, Browser.Query("SELECT * FROM HostFolderPermissions WHERE HostID = 4 ORDER BY 2 DESC"))
        Assert.Equal({"5||mjones"}, Browser.Query("SELECT * FROM HostFolderPermissions WHERE HostID = 5"))
    End Sub

    <Fact>
    Public Sub CancelWritesNothing()
        OpenFolder(1)
        Browser.PostBack("PermissionsListBox=Helpdesk", "RevokeButton=Revoke")
        Browser.PostBack("__EVENTTARGET=CancelButton")
        Assert.Equal("/folder.aspx", Browser.Url.AbsolutePath)
        ' The revoke must not reach the table, so folders 1 to 3 keep their nine rows.
        Assert.Equal(9, Browser.Query("SELECT * FROM HostFolderPermissions WHERE HostID <= 3").Length)
    End Sub

    <Fact>
    Public Sub FolderPageShowsTheFolderAndLinksToItsPermissions()
        OpenFolder(1)
        ' With no HostID given, the page falls back to the one that OpenFolder left in Session.
        Browser.Open("folder.aspx")
        Assert.Contains(">Servers<", Browser.Html)
        Assert.Contains("propagates its permissions", Browser.Html)
        Assert.Contains("href=""viewpermissions.aspx?NavigatedFrom=HostsNavTree&amp;HostID=1""", Browser.Html)
    End Sub

    <Fact>
    Public Sub AVisitorNotSignedInIsSentToTheSignIn()
        ' An empty sign-in string skips the sign-in post.
        Dim visitor As New Browser("")
        visitor.Open("viewpermissions.aspx?NavigatedFrom=HostsNavTree&HostID=1")
        Assert.Equal("/SignIn.axd", visitor.Url.AbsolutePath)
        ' Posting only a UserID signs in, and the sign-in then redirects to the ReturnUrl that the
        ' page gave it.
        visitor.PostBack("UserID=jsmith")
        Assert.Equal("/viewpermissions.aspx", visitor.Url.AbsolutePath)
    End Sub
End Class
