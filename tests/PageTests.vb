''' <summary>
''' Each job of ../shared/PLAN.md once through the real host, then the rules they rest on. Each test
''' makes its own users and credential in the host's database.
''' </summary>
Public Class PageTests
    Implements IClassFixture(Of Host)

    ''' <summary>
    ''' Appended right after a quoted user ID, this closes the string, adds the role name as the
    ''' second column and ends the statement, so each test can grant its own user the role in one
    ''' line. The refusal test inserts a different role instead and is turned away.
    ''' </summary>
    Private Const Admin As String = "', 'PS Privileged Account Credentials');"
    Private ReadOnly host As Host

    ''' <summary>
    ''' All tests in this class share one Host through the class fixture, so they use different user
    ''' IDs and privileged account IDs to keep their rows from affecting each other.
    ''' </summary>
    Public Sub New(host As Host)
        Me.host = host
    End Sub

    <Fact>
    Public Sub ViewListsEachPermissionWithItsIconsTooltipsAndSavedPageSize()
        ' vjones has an expiry, and zzulu is the fourth row. Group 101 has flag 1 and 102 has flag
        ' 0, which decides the group icon and menu item below. The GridSettings row applies
        ' because its resolution matches the session's ScreenResolution.
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('viewer" & Admin & "
            INSERT INTO UserAccounts VALUES ('vjones', 'Vic', 'Jones'), ('zzulu', 'Zed', 'Zulu');
            INSERT INTO SecurityGroups VALUES (101, 'View AD Group', 1), (102, 'View Local Group', 0);
            INSERT INTO PrivilegedAccountACL (PrivilegedAccountID, UserID, SecurityGroupID, AccessExpiresAt) VALUES (1, 'vjones', 0, '2027-01-31 14:30:00'), (1, '', 101, NULL), (1, '', 102, NULL), (1, 'zzulu', 0, NULL);
            INSERT INTO GridSettings VALUES ('viewer', 'PrivAccountPermissions', '1920x1080', 3);")
        ' The description is escaped only for the query string. The page must HTML-encode the
        ' ampersand and angle brackets itself, as the next assertion checks. The en-US user
        ' culture sets the format of the expiry tooltip.
        Dim page = New Browser(host, "UserID=viewer&PrivilegedAccountID=1&UserCultureInfo=en-US&ScreenResolution=1920x1080&CredentialDescription=" & Uri.EscapeDataString("Tom & <Jerry>")).Get()

        Assert.Contains("<strong>'Tom &amp; &lt;Jerry&gt;'</strong>", page)
        Assert.Contains(".BaseColor {", page)
        Assert.Matches("useraccount.png[^<]*/>\s*<span [^>]*title=""vjones"">Vic Jones</span>", page)
        Assert.Matches("securitygroups.png[^<]*/>\s*<span [^>]*>View AD Group</span>", page)
        Assert.Matches("securitygroupslocal.png[^<]*/>\s*<span [^>]*>View Local Group</span>", page)
        Assert.Contains("title=""Access will expire at 1/31/2027 2:30 PM""", page)
        ' Each membership item appears exactly once: on the row of the one group of its kind, and
        ' on no user row.
        Assert.Single(Regex.Matches(page, ">View Active Directory Security Group Membership<"))
        Assert.Single(Regex.Matches(page, ">View Local Security Group Membership<"))
        ' The saved page size of 3 leaves the fourth row for the next page.
        Assert.DoesNotContain("Zed Zulu", page)
        ' The link to page 2 exists only because four rows exceed the saved page size of 3.
        Assert.Contains(">2</a>", page)
    End Sub

    <Fact>
    Public Sub RefusesUsersWithoutTheRoleAndSessionsWithoutAUser()
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('otherrole', 'PS Other Role');")
        Dim browser As New Browser(host, "UserID=otherrole&PrivilegedAccountID=2")
        browser.Get()
        ' Redirects are not followed, so Location still holds the target of the refusal.
        Assert.Equal("/error/nonsecurityadmin.aspx", browser.Location)

        browser = New Browser(host, Nothing)
        browser.Get()
        ' A session with no sign-in is sent to sign-in, with the page path URL-encoded as
        ' ReturnUrl.
        Assert.Equal("/signin.ashx?ReturnUrl=%2fadmin%2fprivilegedaccounts%2fpermissions.aspx", browser.Location)
    End Sub

    <Fact>
    Public Sub ListsGroupMembersAndDropsTheExpandControlOfRowsWithoutMembers()
        ' Group 301 has two members and 302 has none. glee is also granted directly, so her name
        ' appears both as a row and as a member.
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('members" & Admin & "
            INSERT INTO UserAccounts VALUES ('glee', 'Gail', 'Lee'), ('gkim', 'Gus', 'Kim');
            INSERT INTO SecurityGroups VALUES (301, 'Members Group', 0), (302, 'Empty Group', 0);
            INSERT INTO SecurityGroupsMembership VALUES (301, 'glee'), (301, 'gkim');
            INSERT INTO PrivilegedAccountACL (PrivilegedAccountID, UserID, SecurityGroupID) VALUES (3, '', 301), (3, '', 302), (3, 'glee', 0);")
        Dim page = New Browser(host, "UserID=members&PrivilegedAccountID=3").Get()

        Assert.Matches("Gail\s+Lee\s+\(glee\)", page)
        Assert.Matches("Gus\s+Kim\s+\(gkim\)", page)
        ' Only the group with members keeps an expand control. The next pattern checks that it
        ' sits in the Members Group row by not letting the match cross a closing row tag.
        Assert.Single(Regex.Matches(page, "class=""rgExpand"""))
        Assert.Matches("(?s)class=""rgExpand""(?:(?!</tr>).)*Members Group", page)
    End Sub

    <Fact>
    Public Sub ModifyExpiryTimeOpensTheExpiryPopup()
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('expiry" & Admin & "
            INSERT INTO UserAccounts VALUES ('ejones', 'Eve', 'Jones');
            INSERT INTO PrivilegedAccountACL (PrivilegedAccountID, UserID, SecurityGroupID) VALUES (4, 'ejones', 0);")
        Dim browser As New Browser(host, "UserID=expiry&PrivilegedAccountID=4")
        browser.Get()

        ' Menu gets the postback target from the row whose menu markup holds the user ID fragment.
        ' The item text is then sent again as the event argument, and the response carries the
        ' popup script with its width and height.
        Dim page = browser.PostBack(browser.Menu("¿ejones¿", "Modify Expiry Time"), "Modify Expiry Time")
        Assert.Contains("top.openMyRadWindow('/admin/privilegedaccounts/setexpirydate.aspx', 520, 440);", page)
    End Sub

    <Fact>
    Public Sub ViewMembershipOpensThePopupForTheGroup()
        ' The ampersand in the group name checks that the popup query encodes it, with spaces as
        ' plus signs.
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('membership" & Admin & "
            INSERT INTO SecurityGroups VALUES (501, 'Ops & Admins', 1), (502, 'Desk', 0);
            INSERT INTO PrivilegedAccountACL (PrivilegedAccountID, UserID, SecurityGroupID) VALUES (5, '', 501), (5, '', 502);")
        Dim browser As New Browser(host, "UserID=membership&PrivilegedAccountID=5")
        browser.Get()

        browser.PostBack(browser.Menu("¿501¿", "View Active Directory Security Group Membership"), "View Active Directory Security Group Membership")
        Assert.Contains("top.openMyRadWindow('/passwords/shared/viewsecuritygroupmembership.aspx?SecurityGroupID=501&SecurityGroupName=Ops+%26+Admins&MemberType=Active Directory Security Group', 450, 550);", browser.Page)
        ' PostBack scrapes hidden fields from Page, so this second postback uses the state
        ' returned by the first one, not by the initial Get.
        browser.PostBack(browser.Menu("¿502¿", "View Local Security Group Membership"), "View Local Security Group Membership")
        Assert.Contains("viewsecuritygroupmembership.aspx?SecurityGroupID=502&SecurityGroupName=Desk&MemberType=Local Security Group'", browser.Page)
    End Sub

    <Fact>
    Public Sub RemoveAccessDeletesThePermission()
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('remover" & Admin & "
            INSERT INTO UserAccounts VALUES ('rgone', 'Rob', 'Gone'), ('rstay', 'Ria', 'Stay');
            INSERT INTO PrivilegedAccountACL (PrivilegedAccountID, UserID, SecurityGroupID) VALUES (6, 'rgone', 0), (6, 'rstay', 0);")
        Dim browser As New Browser(host, "UserID=remover&PrivilegedAccountID=6")
        browser.Get()

        Dim page = browser.PostBack(browser.Menu("¿rgone¿", "Remove Access"), "Remove Access")
        ' Sql trims sqlite3's trailing newline, so the one remaining row compares equal to the
        ' bare user ID.
        Assert.Equal("rstay", host.Sql("SELECT UserID FROM PrivilegedAccountACL WHERE PrivilegedAccountID = 6;"))
        Assert.DoesNotContain("Rob Gone", page)
        Assert.Contains("Ria Stay", page)
    End Sub

    <Fact>
    Public Sub LayoutActionSavesThePageSizeForTheNextVisit()
        ' The recursive CTE counts from 701 while ID is below 711, which makes 11 groups. Every
        ' one of them is granted to account 7.
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('layout" & Admin & "
            WITH RECURSIVE Groups(ID) AS (SELECT 701 UNION ALL SELECT ID + 1 FROM Groups WHERE ID < 711) INSERT INTO SecurityGroups SELECT ID, 'Layout ' || ID, 0 FROM Groups;
            INSERT INTO PrivilegedAccountACL (PrivilegedAccountID, SecurityGroupID) SELECT 7, SecurityGroupID FROM SecurityGroups WHERE SecurityGroupName LIKE 'Layout %';")
        Dim browser As New Browser(host, "UserID=layout&PrivilegedAccountID=7&ScreenResolution=1280x720")
        ' No GridSettings row exists for this user at 1280x720, so the default page size of 10
        ' shows 10 of the 11 rows.
        Assert.Equal(10, Regex.Matches(browser.Get(), "<tr id=""RadGrid1_i").Count)

        ' The combo box is the event target, and its own field carries the chosen value "0".
        browser.PostBack("GridActionsComboBox", "", {"GridActionsComboBox", "0"})
        Assert.Contains("displayPopupMessage('Grid Settings Successfully Saved.');", browser.Page)
        Assert.Equal(11, Regex.Matches(browser.Page, "<tr id=""RadGrid1_i").Count)
        Assert.Equal("0", host.Sql("SELECT PageSize FROM GridSettings WHERE UserID = 'layout' AND ScreenResolution = '1280x720';"))
        ' "0" is all records: paging stays off on the next visit.
        Assert.Equal(11, Regex.Matches(browser.Get(), "<tr id=""RadGrid1_i").Count)
    End Sub

    <Fact>
    Public Sub ButtonsRedirectToGrantAndBack()
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('buttons" & Admin)
        Dim browser As New Browser(host, "UserID=buttons&PrivilegedAccountID=8")
        browser.Get()
        ' The redirect response is kept in Page and Location. Its body is not the form, so the Get
        ' below reloads the page before the next postback.
        browser.PostBack("GrantPermissionsButton")
        Assert.EndsWith("/addpermissions.aspx", browser.Location)

        browser.Get()
        browser.PostBack("BackButton")
        Assert.Equal("/admin/privilegedaccounts/default.aspx", browser.Location)
    End Sub

    <Fact>
    Public Sub RefreshThroughTheAjaxManagerShowsTheCurrentData()
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('refresh" & Admin & "
            INSERT INTO UserAccounts VALUES ('fnew', 'Fay', 'New');")
        Dim browser As New Browser(host, "UserID=refresh&PrivilegedAccountID=9")
        Dim page = browser.Get()
        ' The text is matched exactly, including the line feed and the eight-space indent before
        ' $find.
        Assert.Contains("function refreshGrid() {" & vbLf & "        $find(""RadAjaxManager1"").ajaxRequest();", page)
        ' The registered component turns ajaxRequest into a postback targeting RadAjaxManager1.
        ' Posting back with that target below therefore stands in for the client-side refresh.
        Assert.Contains("Sys.Application.addComponent({get_id:function(){return 'RadAjaxManager1'},ajaxRequest:function(argument){__doPostBack('RadAjaxManager1',argument||'')}});", page)

        ' The row is inserted after the page has loaded, so only the postback response can show
        ' it.
        host.Sql("INSERT INTO PrivilegedAccountACL (PrivilegedAccountID, UserID) VALUES (9, 'fnew');")
        Assert.Contains("Fay New", browser.PostBack("RadAjaxManager1"))
    End Sub

    <Fact>
    Public Sub PassiveNodeDisablesEveryChange()
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('passive" & Admin & "
            INSERT INTO UserAccounts VALUES ('pjones', 'Pat', 'Jones');
            INSERT INTO PrivilegedAccountACL (PrivilegedAccountID, UserID) VALUES (10, 'pjones');")
        ' PassiveNode in the session is what switches the button, combo box and row menu items to
        ' their disabled forms checked below.
        Dim page = New Browser(host, "UserID=passive&PrivilegedAccountID=10&PassiveNode=True").Get()

        Assert.Matches("id=""GrantPermissionsButton""[^>]*class=""[^""]*stLink_Disabled""", page)
        Assert.Matches("<select [^>]*disabled=""disabled""", page)
        Assert.Contains("<li class=""rmDisabled"">Modify Expiry Time</li>", page)
        Assert.Contains("<li class=""rmDisabled"">Remove Access</li>", page)
    End Sub

    <Fact>
    Public Sub SaveKeepsTheCurrentPageSizeForThisScreenResolutionOnly()
        ' The 800x600 row must survive the save. The session's 1024x768 has no row yet, so Save
        ' stores the current default size of 10 for it.
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('resolutions" & Admin & "
            INSERT INTO GridSettings VALUES ('resolutions', 'PrivAccountPermissions', '800x600', 20);")
        Dim browser As New Browser(host, "UserID=resolutions&PrivilegedAccountID=11&ScreenResolution=1024x768")
        browser.Get()
        browser.PostBack("GridActionsComboBox", "", {"GridActionsComboBox", "Save"})
        ' sqlite3's default list mode separates columns with a bar and rows with a line feed, and
        ' ORDER BY fixes the row order.
        Assert.Equal("1024x768|10" & vbLf & "800x600|20", host.Sql("SELECT ScreenResolution, PageSize FROM GridSettings WHERE UserID = 'resolutions' ORDER BY ScreenResolution;"))
    End Sub

    <Fact>
    Public Sub ExpiryFallsBackToTheSessionCultureWithoutAUserCulture()
        ' cnone has no UserAccounts row and the session has no UserCultureInfo, so the de-DE
        ' CultureInfo session value sets the tooltip's date format.
        host.Sql("INSERT INTO SecurityAdminRoles VALUES ('culture" & Admin & "
            INSERT INTO PrivilegedAccountACL (PrivilegedAccountID, UserID, AccessExpiresAt) VALUES (12, 'cnone', '2027-01-31 14:30:00');")
        Dim page = New Browser(host, "UserID=culture&PrivilegedAccountID=12&CultureInfo=de-DE").Get()
        Assert.Contains("title=""Access will expire at 31.01.2027 14:30""", page)
    End Sub

End Class
