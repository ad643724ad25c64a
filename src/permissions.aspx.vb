Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports Passwordstate


Public Class admin_privilegedaccounts_permissions
    Inherits System.Web.UI.Page

    Protected WithEvents RadCodeBlock2 As Global.Telerik.Web.UI.RadCodeBlock
    Protected WithEvents RadScriptManager1 As Global.Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadAjaxManager1 As Global.Telerik.Web.UI.RadAjaxManager
    Protected WithEvents RadCodeBlock3 As Global.Telerik.Web.UI.RadCodeBlock
    Protected WithEvents RadGrid1 As Global.Telerik.Web.UI.RadGrid
    Protected WithEvents GridActionsComboBox As Global.Telerik.Web.UI.RadComboBox
    Protected WithEvents MainPanel As Global.Telerik.Web.UI.RadAjaxPanel

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then

            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)
            litHead.Text = System.Environment.NewLine & Common.ReturnCSSStyling()

            ' Response.Redirect with True ends the response here, so a user without the security
            ' admin role never reaches the grid setup or the passive-node handling below.
            If SecurityAdmin.QueryIfSecurityAdminRole("PS Privileged Account Credentials") = False Then
                Response.Redirect("/error/nonsecurityadmin.aspx", True)
            End If

            ' Saved layouts are keyed by "PrivAccountPermissions" plus the session's screen
            ' resolution. GridActionsComboBox_SelectedIndexChanged saves under the same key, so
            ' the two strings must stay identical.
            GridSetting.LoadGridSettings("PrivAccountPermissions", Session("ScreenResolution"), RadGrid1)

            ' On a passive node the grant button is disabled. Its client click script is removed
            ' and it is restyled as disabled. Per-row write actions are switched off in
            ' RadGrid1_ItemDataBound.
            If Session("PassiveNode") = True Then
                GrantPermissionsButton.Enabled = False
                GrantPermissionsButton.OnClientClick = Nothing
                GrantPermissionsButton.CssClass = "stLink_Disabled"
                GridActionsComboBox.Enabled = False
            End If
        
        End If
        
    End Sub

    ''' <summary>
    ''' This has no Handles clause, so it is wired from the page markup to each row's RadMenu1. The
    ''' item's Value is the delimited row string built in RadGrid1_ItemDataBound. Index 0 is the ACL
    ''' ID, 1 the user ID, 2 the security group ID, 3 the AD flag, 4 the expiry, 5 the member type
    ''' and 6 the group name.
    ''' </summary>
    Protected Sub RadMenu1_ItemClick(sender As Object, e As RadMenuEventArgs)

        Dim privAccountPermission As String = e.Item.Value

        ' Split relies on no field containing the "¿" delimiter itself. Such a character would
        ' shift every later index read below.
        Dim privAccountInfoArray As String() = privAccountPermission.Split("¿"c)

        ' The dispatch uses the menu item's text, so these strings must match the markup and the
        ' FindItemByText calls in RadGrid1_ItemDataBound.
        Select Case e.Item.Text

            Case "Modify Expiry Time"

                ' The expiry page receives its row context through session values rather than the
                ' query string. It opens in a 520 by 440 window on the top frame.
                Session("PrivilegedAccountACLID") = privAccountInfoArray(0)
                Session("SecurityGroupID") = privAccountInfoArray(2)
                Session("ForUserID") = privAccountInfoArray(1)
                Session("MemberType") = privAccountInfoArray(5)
                Session("UserSecurityGroup") = privAccountInfoArray(6)
                Session("AccessExpiresAt") = privAccountInfoArray(4)

                Dim sPopupScript As String = "top.openMyRadWindow('/admin/privilegedaccounts/setexpirydate.aspx', 520, 440);"
                ' Every case registers under the same "OpenWindow" key, so at most one popup
                ' script is emitted per postback.
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "OpenWindow", sPopupScript, True)

            Case "View Local Security Group Membership"
                
                Session("SecurityGroupID") = privAccountInfoArray(2)
                ' The group name is URL-encoded because it may contain spaces or ampersands.
                ' MemberType tells the shared membership page which kind of group to show. The AD
                ' case below builds the identical URL.
                Dim url As String = "/passwords/shared/viewsecuritygroupmembership.aspx?SecurityGroupID=" & privAccountInfoArray(2) & "&SecurityGroupName=" & Server.UrlEncode(privAccountInfoArray(6)) & "&MemberType=" & privAccountInfoArray(5)
                Dim sPopupScript As String = "top.openMyRadWindow('" & url & "', 450, 550);"
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "OpenWindow", sPopupScript, True)
                RadGrid1.Rebind()

            Case "View Active Directory Security Group Membership"

                Session("SecurityGroupID") = privAccountInfoArray(2)
                Dim url As String = "/passwords/shared/viewsecuritygroupmembership.aspx?SecurityGroupID=" & privAccountInfoArray(2) & "&SecurityGroupName=" & Server.UrlEncode(privAccountInfoArray(6)) & "&MemberType=" & privAccountInfoArray(5)
                Dim sPopupScript As String = "top.openMyRadWindow('" & url & "', 450, 550);"
                ScriptManager.RegisterStartupScript(Me, Me.GetType(), "OpenWindow", sPopupScript, True)
                RadGrid1.Rebind()

            ' Removal passes the ACL ID, user ID, group ID and group name. Rebinding afterwards
            ' drops the removed row from the grid.
            Case "Remove Access"

                PrivilegedAccount.RemovePrivilegedAccountsPermissions(privAccountInfoArray(0), privAccountInfoArray(1), privAccountInfoArray(2), privAccountInfoArray(6))
                RadGrid1.Rebind()

        End Select

    End Sub

    ''' <summary>
    ''' Runs once per grid item; only data rows are processed. Each DataKeyValues name read here
    ''' must appear in the table view's DataKeyNames, or the lookup fails.
    ''' </summary>
    Protected Sub RadGrid1_ItemDataBound(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridItemEventArgs) Handles RadGrid1.ItemDataBound

        If TypeOf e.Item Is GridDataItem Then
            
            Dim rightClickMenu As RadMenu = e.Item.FindControl("RadMenu1")

            Dim PrivilegedAccountACLID As String = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("PrivilegedAccountACLID").ToString()
            Dim userID As String = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("UserID").ToString()
            Dim SecurityGroupID As String = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("SecurityGroupID").ToString()
            Dim ADSecurityGroup As String = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("ADSecurityGroup").ToString()
            Dim UserSecGroup As String = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("UserSecurityGroup").ToString()
            Dim AccessExpiresAt As String = e.Item.OwnerTableView.DataKeyValues(e.Item.ItemIndex)("AccessExpiresAt").ToString()


            ' A non-empty user ID means a user account. Otherwise ADSecurityGroup, the string form
            ' of a Boolean, picks the group type. For example, userID "" and ADSecurityGroup
            ' "True" give "Active Directory Security Group".
            Dim memberType As String = ""

            If userID <> "" Then
                memberType = "User Account"
            Else
                If ADSecurityGroup = "True" Then
                    memberType = "Active Directory Security Group"
                Else
                    memberType = "Local Security Group"
                End If
            End If
            
            ' User rows with group ID "0" hide both membership items. Group rows show only the
            ' item matching their type, and the other keeps its markup visibility. For example,
            ' SecurityGroupID "12" with ADSecurityGroup "False" shows only the local item. An
            ' empty group ID falls through both branches.
            If SecurityGroupID = "0" And userID <> "" Then
                rightClickMenu.FindItemByText("View Active Directory Security Group Membership").Visible = False
                rightClickMenu.FindItemByText("View Local Security Group Membership").Visible = False
            ElseIf SecurityGroupID <> "" Then
                If ADSecurityGroup = "True" Then
                    rightClickMenu.FindItemByText("View Active Directory Security Group Membership").Visible = True
                Else
                    rightClickMenu.FindItemByText("View Local Security Group Membership").Visible = True
                End If
            End If

            ' The seven fields are joined in the order RadMenu1_ItemClick reads them back by
            ' index. The same string goes on all four items, so whichever is clicked carries the
            ' full row context.
            Dim PrivilegedAccountACL As String = PrivilegedAccountACLID & "¿" & userID & "¿" & SecurityGroupID & "¿" & ADSecurityGroup & "¿" & AccessExpiresAt & "¿" & memberType & "¿" & UserSecGroup
            rightClickMenu.FindItemByText("Modify Expiry Time").Value = PrivilegedAccountACL
            rightClickMenu.FindItemByText("View Local Security Group Membership").Value = PrivilegedAccountACL
            rightClickMenu.FindItemByText("View Active Directory Security Group Membership").Value = PrivilegedAccountACL
            rightClickMenu.FindItemByText("Remove Access").Value = PrivilegedAccountACL


            If TypeOf e.Item Is GridDataItem Then
                Dim item As GridDataItem = e.Item

                ' Find the expiry image inside the column's item template.
                Dim expiresAtImage As WebControls.Image = CType(item("AccessExpiresAt").FindControl("ExpiresAtImage"), WebControls.Image)

                ' Set its tooltip to the expiry time.
                If item.GetDataKeyValue("AccessExpiresAt").ToString() <> "" Then

                    ' A non-empty per-user culture wins over the session-wide "CultureInfo".
                    ' Passing False ignores machine-level user overrides, so the format depends
                    ' only on the culture name. The tooltip format joins the short date and short
                    ' time patterns; for "en-US" this yields "{0:M/d/yyyy h:mm tt}".
                    If Session("UserCultureInfo").ToString() <> "" Then
                        Dim dfi = New System.Globalization.CultureInfo(Session("UserCultureInfo").ToString(), False).DateTimeFormat

                        ' CType to DateTime requires the data key to hold a DateTime or a
                        ' convertible string; the empty case was excluded above.
                        expiresAtImage.ToolTip = "Access will expire at " & String.Format("{0:" & dfi.ShortDatePattern & " " & dfi.ShortTimePattern & "}", CType(item.GetDataKeyValue("AccessExpiresAt"), DateTime))
                    Else
                        Dim dfi = New System.Globalization.CultureInfo(Session("CultureInfo").ToString(), False).DateTimeFormat

                        expiresAtImage.ToolTip = "Access will expire at " & String.Format("{0:" & dfi.ShortDatePattern & " " & dfi.ShortTimePattern & "}", CType(item.GetDataKeyValue("AccessExpiresAt"), DateTime))
                    End If
                End If
            End If


            ' Only the write actions are disabled on a passive node. The membership views stay
            ' usable.
            If Session("PassiveNode") = True Then
                rightClickMenu.FindItemByText("Modify Expiry Time").Enabled = False
                rightClickMenu.FindItemByText("Remove Access").Enabled = False
            End If

        End If

    End Sub


    ''' <summary>
    ''' Value "0" turns paging off. "Save" keeps the current page size and only stores the layout.
    ''' Any other value is a page size, so "50" turns paging on with 50 rows per page.
    ''' </summary>
    Protected Sub GridActionsComboBox_SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs) Handles GridActionsComboBox.SelectedIndexChanged

        Dim pageSize As String = GridActionsComboBox.SelectedValue

        Select Case pageSize
            Case "0"
                RadGrid1.AllowPaging = False

            Case "Save"
                ' The integer page size is implicitly converted to a string so SaveGridSettings
                ' receives the size in use.
                pageSize = RadGrid1.PageSize

            Case Else
                RadGrid1.AllowPaging = True
                ' This relies on implicit string-to-integer conversion, so every other combo item
                ' value must be numeric.
                RadGrid1.PageSize = pageSize

        End Select

        GridSetting.SaveGridSettings("PrivAccountPermissions", Session("ScreenResolution"), RadGrid1, pageSize)

        ' Returning to the first page keeps the page index in range after the page size changes.
        RadGrid1.CurrentPageIndex = 0
        RadGrid1.Rebind()

        ' Resetting to the placeholder lets the same action be picked again and still register as
        ' a selection change.
        GridActionsComboBox.SelectedValue = "Grid Layout Actions..."

        Dim displayJavascript As String = "displayPopupMessage('Grid Settings Successfully Saved.');"
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "runJavaScript", displayJavascript, True)

    End Sub


    ''' <summary>
    ''' The grid raises this whenever it needs data, including on every Rebind. The account ID comes
    ''' from a session value that must already be set.
    ''' </summary>
    Protected Sub RadGrid1_NeedDataSource(source As Object, e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource

        RadGrid1.DataSource = PrivilegedAccount.QueryPrivilegedAccountPermissions(Session("PrivilegedAccountID"))

    End Sub

    ''' <summary>
    ''' Prunes the grid's filter menu down to the listed operators, and runs once when the grid
    ''' initialises.
    ''' </summary>
    Private Sub RadGrid1_Init(sender As Object, e As EventArgs) Handles RadGrid1.Init

        Dim filter As Telerik.Web.UI.GridFilterMenu = RadGrid1.FilterMenu
        Dim i As Integer = 0

        ' The index advances only when an item is kept, because RemoveAt shifts later items down.
        ' A For loop would skip the item after each removal.
        While i < filter.Items.Count
            If filter.Items(i).Text = "NoFilter" _
            Or filter.Items(i).Text = "Contains" _
            Or filter.Items(i).Text = "DoesNotContain" _
            Or filter.Items(i).Text = "StartsWith" _
            Or filter.Items(i).Text = "EndsWith" _
            Or filter.Items(i).Text = "EqualTo" _
            Or filter.Items(i).Text = "NotEqualTo" _
            Or filter.Items(i).Text = "GreaterThan" _
            Or filter.Items(i).Text = "LessThan" _
            Or filter.Items(i).Text = "GreaterThanOrEqualTo" _
            Or filter.Items(i).Text = "LessThanOrEqualTo" Then
                i += 1
            Else
                filter.Items.RemoveAt(i)
            End If
        End While

    End Sub

    Protected Sub GrantPermissionsButton_Click(sender As Object, e As EventArgs) Handles GrantPermissionsButton.Click
        Response.Redirect("addpermissions.aspx")
    End Sub

    Protected Sub BackButton_Click(sender As Object, e As EventArgs) Handles BackButton.Click
        Response.Redirect("/admin/privilegedaccounts/default.aspx")
    End Sub

    ''' <summary>
    ''' Any client-side ajax request resets sorting and grouping to the defaults and reloads the
    ''' data.
    ''' </summary>
    Protected Sub RadAjaxManager1_AjaxRequest(sender As Object, e As AjaxRequestEventArgs) Handles RadAjaxManager1.AjaxRequest

        RadGrid1.MasterTableView.SortExpressions.Clear()
        RadGrid1.MasterTableView.GroupByExpressions.Clear()
        RadGrid1.Rebind()

    End Sub

    ''' <summary>
    ''' Clearing the expand column's cell for rows whose nested Label1 is empty hides the expand
    ''' control on rows with no detail to show. This runs after binding, so the labels already hold
    ''' their bound text.
    ''' </summary>
    Protected Sub RadGrid1_PreRender(sender As Object, e As EventArgs) Handles RadGrid1.PreRender

        Dim items() As GridItem
        Dim label As Label

        items = RadGrid1.MasterTableView.GetItems(GridItemType.NestedView)
        For Each nestedItem As GridNestedViewItem In items
            label = DirectCast(nestedItem.FindControl("Label1"), Label)

            If label.Text = "" Then
                Dim Item As GridDataItem = nestedItem.ParentItem
                Dim Cell As System.Web.UI.WebControls.TableCell = Item("ExpandColumn")
                Cell.Controls.Clear()
            End If
        Next

    End Sub

End Class
