' Builds the server control tree for an admin page that lists the permissions applied to one
' privileged account credential, and supplies the data-binding handlers that fill each grid row.
' BuildControlTree is the root: it adds the document head (BuildHead1) and the form (BuildForm1),
' and each Build method creates its control, stores it in the matching page field, sets its
' properties and adds its children in render order. The Telerik grid RadGrid1 shows one row per
' permission. For security group rows, a nested view lists the group's members through
' SqlDataSource2, keyed on SecurityGroupID. FrameworkInitialize triggers the build, and the shared
' string resource read in the constructor feeds the render delegates of the code blocks.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Web
Imports System.Web.Compilation
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

Namespace ASP
    Partial Public Class admin_privilegedaccounts_permissions_aspx
        Inherits Global.admin_privilegedaccounts_permissions
        Implements System.Web.SessionState.IRequiresSessionState

        ''' <summary>
        ''' Shared across all instances, so the string resource and the dependency list are read
        ''' once per application domain. The first constructor sets these fields and later instances
        ''' reuse them.
        ''' </summary>
        Private Shared _initialized As Boolean
        ''' <summary>
        ''' Holds the page's embedded string resource; the code block render delegates read byte
        ''' ranges of it through WriteUTF8ResourceString.
        ''' </summary>
        Private Shared _stringResource As Object
        Private Shared _fileDependencies As Object

        ''' <summary>
        ''' Sets the app-relative path on every instance. Only the first instance loads the shared
        ''' resource and dependency list, and _initialized is set last.
        ''' </summary>
        Public Sub New()
            Me.AppRelativeVirtualPath = "~/admin/privilegedaccounts/permissions.aspx"
            If Not _initialized Then
                _stringResource = Me.ReadStringResource()
                ' dependencies(1) declares a two-element array, indexes 0 and 1, one for the
                ' markup file and one for its code file.
                Dim dependencies(1) As String
                dependencies(0) = "~/admin/privilegedaccounts/permissions.aspx"
                dependencies(1) = "~/admin/privilegedaccounts/permissions.aspx.vb"
                _fileDependencies = GetWrappedFileDependencies(dependencies)
                _initialized = True
            End If
            ' ScriptTimeout is measured in seconds. It is assigned on every construction, not only
            ' inside the one-time block.
            Server.ScriptTimeout = 30000000
        End Sub

        ''' <summary>
        ''' Returning False means page events are not wired by method name. Every handler on this
        ''' page must be attached explicitly, as the AddHandler calls below do.
        ''' </summary>
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Template children get TemplateControl set to this page so that data-binding expressions
        ''' and relative URLs inside grid and repeater templates resolve against the page.
        ''' </summary>
        Private Function NewTemplateLiteral(text As String) As LiteralControl
            Dim content As New LiteralControl(text)
            content.TemplateControl = Me
            Return content
        End Function

        ''' <summary>
        ''' rel and type are set as raw attributes through IAttributeAccessor because HtmlLink
        ''' exposes only Href as a typed property. HtmlLink resolves the "~/" Href against the
        ''' application root when it renders.
        ''' </summary>
        Private Function BuildStylesheetLink(href As String) As HtmlLink
            Dim link As New HtmlLink()
            link.Href = href
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        ''' <summary>
        ''' The literal is stored in the litHead field so the page's own code can set head markup at
        ''' run time. It renders nothing until its Text is set.
        ''' </summary>
        Private Function BuildLitHead() As Literal
            Dim headLiteral As New Literal()
            litHead = headLiteral
            headLiteral.ID = "litHead"
            Return headLiteral
        End Function

        ''' <summary>
        ''' This code block has no ID or field. Its content is produced entirely by
        ''' RenderSpriteCodeBlock through a render delegate.
        ''' </summary>
        Private Function BuildSpriteCodeBlock() As RadCodeBlock
            Dim codeBlock As New RadCodeBlock()
            codeBlock.SetRenderMethodDelegate(AddressOf RenderSpriteCodeBlock)
            Return codeBlock
        End Function

        ''' <summary>
        ''' The output is two slices of the shared string resource, offsets 0 to 349 and 349 to 789
        ''' (349 + 440), with the grid skin's sprite image URL written between them. The URL comes
        ''' from the skin registrar, so it always points at the embedded resource served for this
        ''' page.
        ''' </summary>
        Private Sub RenderSpriteCodeBlock(writer As HtmlTextWriter, parameterContainer As Control)
            Me.WriteUTF8ResourceString(writer, 0, 349, True)
            writer.Write(Telerik.Web.SkinRegistrar.GetWebResourceUrl(Me.Page, GetType(RadGrid), "Telerik.Web.UI.Skins.Metro.Common.radActionsSprite.png"))
            Me.WriteUTF8ResourceString(writer, 349, 440, True)
        End Sub

        ''' <summary>
        ''' RadCodeBlock2 is stored in its page field. Like the sprite block, it renders through a
        ''' delegate rather than holding child controls.
        ''' </summary>
        Private Function BuildRadCodeBlock2() As RadCodeBlock
            Dim codeBlock As New RadCodeBlock()
            RadCodeBlock2 = codeBlock
            codeBlock.ID = "RadCodeBlock2"
            codeBlock.SetRenderMethodDelegate(AddressOf RenderRadCodeBlock2)
            Return codeBlock
        End Function

        ''' <summary>
        ''' Writes the resource slice that begins at offset 789, right after the sprite block's
        ''' slices, then the AJAX manager's client ID, then the closing text. The result is script
        ''' that calls ajaxRequest on the manager, which BuildManagerAjaxSetting maps to refreshing
        ''' RadGrid1. The client ID must come from the control at render time because it depends on
        ''' the naming container.
        ''' </summary>
        Private Sub RenderRadCodeBlock2(writer As HtmlTextWriter, parameterContainer As Control)
            Me.WriteUTF8ResourceString(writer, 789, 518, True)
            writer.Write(RadAjaxManager1.ClientID)
            writer.Write(""").ajaxRequest();" & vbCrLf & "    }" & vbCrLf & vbCrLf & "</script>" & vbCrLf)
        End Sub

        ''' <summary>
        ''' Assembles the head in render order: inline CSS, two stylesheet links, two script tags,
        ''' an empty title, the litHead placeholder and the two code blocks. Changing the order of
        ''' the AddParsedSubObject calls changes the order of the emitted head markup.
        ''' </summary>
        Private Function BuildHead1() As HtmlHead
            Dim pageHead As New HtmlHead("head")
            Head1 = pageHead
            pageHead.ID = "Head1"
            Dim parser As IParserAccessor = pageHead
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<style type=""text/css"">" & vbCrLf & ".loadingImage" & vbCrLf & "{" & vbCrLf & "    float: left;" & vbCrLf & "    padding-top: 5px;" & vbCrLf & "    padding-left: 5px;" & vbCrLf & "}" & vbCrLf & ".style1" & vbCrLf & "    {" & vbCrLf & "        height: 25px;" & vbCrLf & "        width: 25px;" & vbCrLf & "    }" & vbCrLf & "</style>" & vbCrLf & vbCrLf & "    "))
            parser.AddParsedSubObject(BuildStylesheetLink("~/App_Themes/stylesheet-8000.css"))
            parser.AddParsedSubObject(BuildStylesheetLink("~/App_Themes/Menu.Metro.css"))
            ' The script tags are a plain literal, so their src paths are emitted exactly as
            ' written and are not resolved against the application root the way the "~/"
            ' stylesheet links are.
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<script type=""text/javascript"" src=""/App_JScript/jquery-3.4.1.min.js""></script>" & vbCrLf & "<script type=""text/javascript"" src=""/App_JScript/cs_library-8692.min.js""></script>" & vbCrLf))
            parser.AddParsedSubObject(New HtmlTitle())
            parser.AddParsedSubObject(BuildLitHead())
            parser.AddParsedSubObject(BuildSpriteCodeBlock())
            parser.AddParsedSubObject(BuildRadCodeBlock2())
            Return pageHead
        End Function

        ''' <summary>
        ''' The hidden field is only created and registered here; its value is set and read by the
        ''' page's other code or client script.
        ''' </summary>
        Private Function BuildHdnBtnPostback() As HiddenField
            Dim postbackField As New HiddenField()
            hdnBtnPostback = postbackField
            postbackField.ID = "hdnBtnPostback"
            Return postbackField
        End Function

        ''' <summary>
        ''' AsyncPostBackTimeout is in seconds, so partial postbacks may run for up to one hour
        ''' (3600) before the client gives up.
        ''' </summary>
        Private Function BuildRadScriptManager1() As RadScriptManager
            Dim manager As New RadScriptManager()
            RadScriptManager1 = manager
            manager.ID = "RadScriptManager1"
            manager.AsyncPostBackTimeout = 3600
            Return manager
        End Function

        ''' <summary>
        ''' When the manager itself raises an AJAX request, as the script from RenderRadCodeBlock2
        ''' does, only RadGrid1 is re-rendered. Inline mode wraps the grid in a span rather than a
        ''' div.
        ''' </summary>
        Private Function BuildManagerAjaxSetting() As AjaxSetting
            Dim setting As New AjaxSetting()
            setting.AjaxControlID = "RadAjaxManager1"
            Dim updatedControl As New AjaxUpdatedControl()
            updatedControl.ControlID = "RadGrid1"
            updatedControl.UpdatePanelRenderMode = UpdatePanelRenderMode.Inline
            setting.UpdatedControls.Add(updatedControl)
            Return setting
        End Function

        ''' <summary>
        ''' Lets the grid's own postbacks (paging, sorting, expanding, menu clicks) refresh only the
        ''' grid instead of the whole page.
        ''' </summary>
        Private Function BuildGridAjaxSetting() As AjaxSetting
            Dim setting As New AjaxSetting()
            setting.AjaxControlID = "RadGrid1"
            Dim updatedControl As New AjaxUpdatedControl()
            updatedControl.ControlID = "RadGrid1"
            setting.UpdatedControls.Add(updatedControl)
            Return setting
        End Function

        ''' <summary>
        ''' The timeout is passed as a raw attribute through IAttributeAccessor, not a typed
        ''' property, and matches the script manager's 3600 seconds. Both AJAX settings are added
        ''' here, so the manager knows about RadGrid1 before the grid itself is built later in the
        ''' form.
        ''' </summary>
        Private Function BuildRadAjaxManager1() As RadAjaxManager
            Dim ajaxManager As New RadAjaxManager()
            RadAjaxManager1 = ajaxManager
            ajaxManager.ApplyStyleSheetSkin(Me)
            ajaxManager.ID = "RadAjaxManager1"
            CType(ajaxManager, IAttributeAccessor).SetAttribute("AsyncPostBackTimeout", "3600")
            ajaxManager.AjaxSettings.Add(BuildManagerAjaxSetting())
            ajaxManager.AjaxSettings.Add(BuildGridAjaxSetting())
            Return ajaxManager
        End Function

        Private Function BuildImage2() As WebControls.Image
            Dim titleImage As New WebControls.Image()
            Image2 = titleImage
            titleImage.ApplyStyleSheetSkin(Me)
            titleImage.ID = "Image2"
            titleImage.ImageUrl = "~/images/black-discover-hosts-16.png"
            titleImage.ImageAlign = ImageAlign.Baseline
            Return titleImage
        End Function

        Private Function BuildRadCodeBlock3() As RadCodeBlock
            Dim codeBlock As New RadCodeBlock()
            RadCodeBlock3 = codeBlock
            codeBlock.ID = "RadCodeBlock3"
            codeBlock.SetRenderMethodDelegate(AddressOf RenderRadCodeBlock3)
            Return codeBlock
        End Function

        ''' <summary>
        ''' Writes the credential description from session state, HTML-encoded, between fixed text.
        ''' The page implements IRequiresSessionState, so Session is available here.
        ''' </summary>
        Private Sub RenderRadCodeBlock3(writer As HtmlTextWriter, parameterContainer As Control)
            writer.Write(vbCrLf & "    Below are all the permissions applied to the Privileged Account Credential <strong>'")
            writer.Write(HttpUtility.HtmlEncode(Session("CredentialDescription")))
            writer.Write("'</strong>." & vbCrLf & "    <br /><br />" & vbCrLf & vbTab)
        End Sub

        ''' <summary>
        ''' This invisible label exists only to carry the row's SecurityGroupID into the nested
        ''' view. Visible False keeps it out of the HTML, while its Text still survives in view
        ''' state for ExtractNestedViewValues.
        ''' </summary>
        Private Function BuildSecurityGroupIdLabel() As Label
            Dim idLabel As New Label()
            idLabel.TemplateControl = Me
            idLabel.ApplyStyleSheetSkin(Me)
            idLabel.ID = "Label1"
            idLabel.Visible = False
            AddHandler idLabel.DataBinding, AddressOf BindSecurityGroupIdLabel
            Return idLabel
        End Function

        ''' <summary>
        ''' Binds through Page.GetDataItem and leaves Text unchanged when the current data item is
        ''' Nothing. For a row with SecurityGroupID 7, Text becomes "7" under the current culture.
        ''' </summary>
        Public Sub BindSecurityGroupIdLabel(sender As Object, e As EventArgs)
            Dim idLabel As Label = CType(sender, Label)
            If Me.Page.GetDataItem() IsNot Nothing Then
                idLabel.Text = Convert.ToString(Me.Eval("SecurityGroupID"), CultureInfo.CurrentCulture)
            End If
        End Sub

        Private Function BuildMemberImage() As WebControls.Image
            Dim memberImage As New WebControls.Image()
            memberImage.TemplateControl = Me
            memberImage.ApplyStyleSheetSkin(Me)
            memberImage.ID = "SecurityGroupImage2"
            memberImage.BorderWidth = New Unit(0, UnitType.Pixel)
            memberImage.ImageUrl = "~/images/useraccount.png"
            CType(memberImage, IAttributeAccessor).SetAttribute("Style", "vertical-align: middle; width: 12px; height: 12px;")
            Return memberImage
        End Function

        ''' <summary>
        ''' The constructor takes 4 static and 3 data-bound strings, which render interleaved:
        ''' static0, bound0, static1, bound1, static2, bound2, static3. The fixed text supplies the
        ''' space and parentheses, so FirstName "A", Surname "B" and UserID "ab" render as "A B
        ''' (ab)" followed by a line break and the closing div.
        ''' </summary>
        Private Function BuildMemberText() As DataBoundLiteralControl
            Dim memberText As New DataBoundLiteralControl(4, 3)
            memberText.TemplateControl = Me
            memberText.SetStaticString(0, vbCrLf & "                     ")
            memberText.SetStaticString(1, " " & vbCrLf & "                     ")
            memberText.SetStaticString(2, " " & vbCrLf & "                     (")
            memberText.SetStaticString(3, ") " & vbCrLf & "                     <br />" & vbCrLf & "                </div>" & vbCrLf & vbCrLf & "          ")
            AddHandler memberText.DataBinding, AddressOf BindMemberText
            Return memberText
        End Function

        ''' <summary>
        ''' The data comes from the RepeaterItem that contains the literal, so this handler only
        ''' works inside Repeater1's item template. Each field is HTML-encoded before it is stored,
        ''' because the literal writes its strings unencoded.
        ''' </summary>
        Public Sub BindMemberText(sender As Object, e As EventArgs)
            Dim memberText As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            Dim item As RepeaterItem = CType(memberText.BindingContainer, RepeaterItem)
            memberText.SetDataBoundString(0, Convert.ToString(HttpUtility.HtmlEncode(DataBinder.Eval(item.DataItem, "FirstName")), CultureInfo.CurrentCulture))
            memberText.SetDataBoundString(1, Convert.ToString(HttpUtility.HtmlEncode(DataBinder.Eval(item.DataItem, "Surname")), CultureInfo.CurrentCulture))
            memberText.SetDataBoundString(2, Convert.ToString(HttpUtility.HtmlEncode(DataBinder.Eval(item.DataItem, "UserID")), CultureInfo.CurrentCulture))
        End Sub

        ''' <summary>
        ''' Each repeater item opens an indented div. The closing &lt;/div&gt; is the final static
        ''' string in BuildMemberText, so these three children must stay together and in this order.
        ''' </summary>
        Private Sub BuildMemberItemTemplate(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "             " & vbCrLf & "                 <div style=""padding-left: 83px; padding-bottom: 5px;"">" & vbCrLf & "                     "))
            parser.AddParsedSubObject(BuildMemberImage())
            parser.AddParsedSubObject(BuildMemberText())
        End Sub

        Private Function BuildMembersRepeater() As Repeater
            Dim membersRepeater As New Repeater()
            membersRepeater.TemplateControl = Me
            membersRepeater.ItemTemplate = New CompiledTemplateBuilder(AddressOf BuildMemberItemTemplate)
            membersRepeater.ID = "Repeater1"
            membersRepeater.DataSourceID = "SqlDataSource2"
            Return membersRepeater
        End Function

        ''' <summary>
        ''' Defines what shows when a grid row is expanded: the hidden ID label followed by the
        ''' members repeater. The label comes first so it is present for the nested view's
        ''' extraction and the PreRender check described in the template text.
        ''' </summary>
        Private Sub BuildNestedViewTemplate(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "        <!-- Don't need to see the following label - it's just there so we can test in the RadGrid1_PreRender method if we need to hide the expansion arrow image if there are no records -->" & vbCrLf & "        "))
            parser.AddParsedSubObject(BuildSecurityGroupIdLabel())
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "        " & vbCrLf & "        "))
            parser.AddParsedSubObject(BuildMembersRepeater())
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "    "))
        End Sub

        ''' <summary>
        ''' Supplies the two-way binding values for the nested view template. It returns a
        ''' dictionary with SecurityGroupID taken from Label1's text, or an empty dictionary when
        ''' Label1 is not found in the container.
        ''' </summary>
        Public Function ExtractNestedViewValues(container As Control) As IOrderedDictionary
            Dim idLabel As Label = CType(container.FindControl("Label1"), Label)
            Dim values As New OrderedDictionary()
            If idLabel IsNot Nothing Then
                values("SecurityGroupID") = idLabel.Text
            End If
            Return values
        End Function

        ''' <summary>
        ''' Hidden items are still created and kept in the menu with Visible False, so they can be
        ''' shown later without rebuilding the menu. The pointer style is added as a raw attribute.
        ''' </summary>
        Private Function BuildActionsMenuItem(text As String, imageUrl As String, visible As Boolean) As RadMenuItem
            Dim menuItem As New RadMenuItem()
            menuItem.ApplyStyleSheetSkin(Me)
            menuItem.FocusedCssClass = "BaseColor"
            menuItem.Text = text
            menuItem.ImageUrl = imageUrl
            If Not visible Then
                menuItem.Visible = False
            End If
            CType(menuItem, IAttributeAccessor).SetAttribute("style", "cursor: pointer;")
            Return menuItem
        End Function

        ''' <summary>
        ''' PostBack False means clicking the root icon only opens the submenu. Just the four child
        ''' items can reach the server ItemClick handler, and of those only "Modify Expiry Time" and
        ''' "Remove Access" are visible by default. The three image URLs give the root icon separate
        ''' normal, hover and expanded states.
        ''' </summary>
        Private Function BuildActionsRootItem() As RadMenuItem
            Dim rootItem As New RadMenuItem()
            rootItem.ApplyStyleSheetSkin(Me)
            rootItem.GroupSettings.OffsetY = 2
            rootItem.GroupSettings.OffsetX = 1
            rootItem.PostBack = False
            rootItem.Height = New Unit(18, UnitType.Pixel)
            CType(rootItem, IAttributeAccessor).SetAttribute("style", "height: 18px; margin-top: -2px; cursor: pointer;")
            rootItem.ImageUrl = "~/images/action3.png"
            rootItem.HoveredImageUrl = "~/images/action3_hover.png"
            rootItem.ExpandedImageUrl = "~/images/action3_expanded.png"
            rootItem.Value = "RootMenu"
            rootItem.Items.Add(BuildActionsMenuItem("Modify Expiry Time", "~/images/black-history-16.png", True))
            rootItem.Items.Add(BuildActionsMenuItem("View Local Security Group Membership", "~/images/black-membership-16.png", False))
            rootItem.Items.Add(BuildActionsMenuItem("View Active Directory Security Group Membership", "~/images/black-membership-16.png", False))
            rootItem.Items.Add(BuildActionsMenuItem("Remove Access", "~/images/black-delete-16.png", True))
            Return rootItem
        End Function

        ''' <summary>
        ''' One menu is created per grid row, because it lives in the actions column's item
        ''' template. The client function onGridMenuClicked runs before any postback, and
        ''' RadMenu1_ItemClick handles clicks on the server. Transparent colors let the row's own
        ''' background show behind the menu.
        ''' </summary>
        Private Function BuildActionsMenu() As RadMenu
            Dim actionsMenu As New RadMenu()
            actionsMenu.TemplateControl = Me
            actionsMenu.ApplyStyleSheetSkin(Me)
            actionsMenu.ID = "RadMenu1"
            actionsMenu.Skin = "Metro"
            CType(actionsMenu, IAttributeAccessor).SetAttribute("style", "padding-left: 15px; z-index: 10;")
            actionsMenu.OnClientItemClicking = "onGridMenuClicked"
            actionsMenu.BorderColor = System.Drawing.Color.Transparent
            actionsMenu.BackColor = System.Drawing.Color.Transparent
            actionsMenu.ForeColor = System.Drawing.Color.Transparent
            actionsMenu.ClickToOpen = True
            actionsMenu.Items.Add(BuildActionsRootItem())
            AddHandler actionsMenu.ItemClick, AddressOf RadMenu1_ItemClick
            Return actionsMenu
        End Function

        Private Sub BuildActionsTemplate(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "        "))
            parser.AddParsedSubObject(BuildActionsMenu())
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "                    "))
        End Sub

        ''' <summary>
        ''' Filtering is disabled on this column because its cells hold only the actions menu. The
        ''' 60 px width keeps the menu icon compact.
        ''' </summary>
        Private Function BuildActionsColumn() As GridTemplateColumn
            Dim column As New GridTemplateColumn()
            column.ItemTemplate = New CompiledBindableTemplateBuilder(AddressOf BuildActionsTemplate, Nothing)
            column.UniqueName = "ActionsColumn"
            column.HeaderText = "Actions"
            column.AllowFiltering = False
            column.HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            column.ItemStyle.HorizontalAlign = HorizontalAlign.Left
            column.ItemStyle.Width = New Unit(60, UnitType.Pixel)
            Return column
        End Function

        ''' <summary>
        ''' The image's URL is chosen per row during data binding, in BindSecurityGroupImage.
        ''' </summary>
        Private Function BuildSecurityGroupImage() As WebControls.Image
            Dim groupImage As New WebControls.Image()
            groupImage.TemplateControl = Me
            groupImage.ApplyStyleSheetSkin(Me)
            groupImage.ID = "SecurityGroupImage"
            groupImage.BorderWidth = New Unit(0, UnitType.Pixel)
            CType(groupImage, IAttributeAccessor).SetAttribute("Style", "vertical-align: middle; width: 12px; height: 12px;")
            AddHandler groupImage.DataBinding, AddressOf BindSecurityGroupImage
            Return groupImage
        End Function

        ''' <summary>
        ''' Picks the icon from two row fields. SecurityGroupID "0" marks a user row and shows
        ''' useraccount.png. A non-zero ID with ADSecurityGroup "1" shows securitygroups.png, and
        ''' any other value shows securitygroupslocal.png. IIf evaluates all of its arguments, so
        ''' ADSecurityGroup is read on every row, including user rows.
        ''' </summary>
        Public Sub BindSecurityGroupImage(sender As Object, e As EventArgs)
            Dim groupImage As WebControls.Image = CType(sender, WebControls.Image)
            Dim item As GridItem = CType(groupImage.BindingContainer, GridItem)
            groupImage.ImageUrl = Convert.ToString(IIf(DataBinder.Eval(item.DataItem, "SecurityGroupID").ToString() <> "0", IIf(DataBinder.Eval(item.DataItem, "ADSecurityGroup") = "1", "~/images/securitygroups.png", "~/images/securitygroupslocal.png"), "~/images/useraccount.png"), CultureInfo.CurrentCulture)
        End Sub

        Private Function BuildUserSecurityGroupText() As DataBoundLiteralControl
            Dim groupText As New DataBoundLiteralControl(1, 1)
            AddHandler groupText.DataBinding, AddressOf BindUserSecurityGroupText
            Return groupText
        End Function

        ''' <summary>
        ''' An empty UserSecurityGroup is replaced with "&amp;nbsp;" so the span keeps some content
        ''' for the tooltip to attach to. Otherwise the value is HTML-encoded, so "A &amp; B"
        ''' renders as "A &amp;amp; B".
        ''' </summary>
        Public Sub BindUserSecurityGroupText(sender As Object, e As EventArgs)
            Dim groupText As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            Dim item As GridItem = CType(groupText.BindingContainer, GridItem)
            groupText.SetDataBoundString(0, Convert.ToString(IIf(HttpUtility.HtmlEncode(DataBinder.Eval(item.DataItem, "UserSecurityGroup").ToString()) = "", "&nbsp;", HttpUtility.HtmlEncode(Me.Eval("UserSecurityGroup").ToString())), CultureInfo.CurrentCulture))
        End Sub

        ''' <summary>
        ''' The span's ID is the tooltip's TargetControlID. Because both live in the same row
        ''' template, each row's tooltip finds the span in its own row.
        ''' </summary>
        Private Function BuildUserSecurityGroupSpan() As HtmlGenericControl
            Dim groupSpan As New HtmlGenericControl("span")
            groupSpan.TemplateControl = Me
            groupSpan.ID = "UserSecurityGroupSpan"
            Dim parser As IParserAccessor = groupSpan
            parser.AddParsedSubObject(BuildUserSecurityGroupText())
            Return groupSpan
        End Function

        Private Function BuildUserIdText() As DataBoundLiteralControl
            Dim userIdText As New DataBoundLiteralControl(1, 1)
            AddHandler userIdText.DataBinding, AddressOf BindUserIdText
            Return userIdText
        End Function

        ''' <summary>
        ''' Reads UserID through the page's Eval, that is, from the current binding context, and
        ''' HTML-encodes it before storing it as the tooltip's only content.
        ''' </summary>
        Public Sub BindUserIdText(sender As Object, e As EventArgs)
            Dim userIdText As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            userIdText.SetDataBoundString(0, Convert.ToString(HttpUtility.HtmlEncode(Me.Eval("UserID").ToString()), CultureInfo.CurrentCulture))
        End Sub

        ''' <summary>
        ''' Shows the row's UserID under the user or group name. AutoCloseDelay is in milliseconds,
        ''' so the tooltip closes itself after 60 seconds.
        ''' </summary>
        Private Function BuildUserIdToolTip() As RadToolTip
            Dim userToolTip As New RadToolTip()
            userToolTip.TemplateControl = Me
            userToolTip.ApplyStyleSheetSkin(Me)
            userToolTip.ID = "RadToolTip2"
            userToolTip.TargetControlID = "UserSecurityGroupSpan"
            userToolTip.RelativeTo = ToolTipRelativeDisplay.Element
            userToolTip.Position = ToolTipPosition.BottomCenter
            userToolTip.Skin = "Silk"
            userToolTip.AutoCloseDelay = 60000
            Dim parser As IParserAccessor = userToolTip
            parser.AddParsedSubObject(BuildUserIdText())
            Return userToolTip
        End Function

        ''' <summary>
        ''' The row cell shows the type icon, the name span and the UserID tooltip in that order.
        ''' The tooltip must be added after the span whose ID it targets.
        ''' </summary>
        Private Sub BuildUserSecurityGroupTemplate(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "            "))
            parser.AddParsedSubObject(BuildSecurityGroupImage())
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "            "))
            parser.AddParsedSubObject(BuildUserSecurityGroupSpan())
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "            "))
            parser.AddParsedSubObject(BuildUserIdToolTip())
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "            "))
        End Sub

        ''' <summary>
        ''' DataField and SortExpression both name UserSecurityGroup, so sorting this template
        ''' column orders rows by that field even though the cell content is built by hand.
        ''' </summary>
        Private Function BuildUserSecurityGroupColumn() As GridTemplateColumn
            Dim column As New GridTemplateColumn()
            column.ItemTemplate = New CompiledBindableTemplateBuilder(AddressOf BuildUserSecurityGroupTemplate, Nothing)
            column.UniqueName = "UserSecurityGroup"
            column.DataField = "UserSecurityGroup"
            column.SortExpression = "UserSecurityGroup"
            column.HeaderText = "User or Security Group"
            column.HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            column.ItemStyle.HorizontalAlign = HorizontalAlign.Left
            Return column
        End Function

        Private Function BuildExpiresAtImage() As WebControls.Image
            Dim expiresImage As New WebControls.Image()
            expiresImage.TemplateControl = Me
            expiresImage.ApplyStyleSheetSkin(Me)
            expiresImage.ID = "ExpiresAtImage"
            expiresImage.BorderWidth = New Unit(0, UnitType.Pixel)
            CType(expiresImage, IAttributeAccessor).SetAttribute("Style", "vertical-align: middle;")
            AddHandler expiresImage.DataBinding, AddressOf BindExpiresAtImage
            Return expiresImage
        End Function

        ''' <summary>
        ''' Shows expires_at.png when AccessExpiresAt has text, and spacer.gif when it is empty. The
        ''' cell therefore holds only an icon, not the time itself.
        ''' </summary>
        Public Sub BindExpiresAtImage(sender As Object, e As EventArgs)
            Dim expiresImage As WebControls.Image = CType(sender, WebControls.Image)
            Dim item As GridItem = CType(expiresImage.BindingContainer, GridItem)
            expiresImage.ImageUrl = Convert.ToString(IIf(DataBinder.Eval(item.DataItem, "AccessExpiresAt").ToString() <> "", "~/images/expires_at.png", "~/images/spacer.gif"), CultureInfo.CurrentCulture)
        End Sub

        Private Sub BuildExpiresAtTemplate(container As Control)
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "            "))
            parser.AddParsedSubObject(BuildExpiresAtImage())
            parser.AddParsedSubObject(NewTemplateLiteral(vbCrLf & "        "))
        End Sub

        ''' <summary>
        ''' DataType String makes the grid treat AccessExpiresAt as text for this column's
        ''' operations. Reorderable False keeps the column in place even apart from the grid's
        ''' client setting.
        ''' </summary>
        Private Function BuildExpiresAtColumn() As GridTemplateColumn
            Dim column As New GridTemplateColumn()
            column.ItemTemplate = New CompiledBindableTemplateBuilder(AddressOf BuildExpiresAtTemplate, Nothing)
            column.DataField = "AccessExpiresAt"
            column.UniqueName = "AccessExpiresAt"
            column.SortExpression = "AccessExpiresAt"
            column.HeaderText = "Expires"
            column.HeaderTooltip = "At what time will access be removed from the Credential"
            column.DataType = GetType(String)
            column.HeaderStyle.HorizontalAlign = HorizontalAlign.Center
            column.ItemStyle.HorizontalAlign = HorizontalAlign.Center
            column.HeaderStyle.Width = New Unit(80, UnitType.Pixel)
            column.Reorderable = False
            Return column
        End Function

        ''' <summary>
        ''' Wires the master table. The nested view is built by BuildNestedViewTemplate and read
        ''' back by ExtractNestedViewValues. ServerBind means expanding a row posts back and binds
        ''' the nested view on the server. The relation pairs the master row's SecurityGroupID with
        ''' the detail key of the same name, which is the name of SqlDataSource2's only select
        ''' parameter.
        ''' </summary>
        Private Sub BuildMasterTableView(tableView As GridTableView)
            tableView.NestedViewTemplate = New CompiledBindableTemplateBuilder(AddressOf BuildNestedViewTemplate, AddressOf ExtractNestedViewValues)
            ' The server-side and client-side key lists name the same seven fields in the same
            ' order, so a row's keys look the same whichever side reads them.
            tableView.DataKeyNames = New String() {"PrivilegedAccountACLID", "PrivilegedAccountID", "SecurityGroupID", "UserID", "UserSecurityGroup", "ADSecurityGroup", "AccessExpiresAt"}
            tableView.ClientDataKeyNames = New String() {"PrivilegedAccountACLID", "PrivilegedAccountID", "SecurityGroupID", "UserID", "UserSecurityGroup", "ADSecurityGroup", "AccessExpiresAt"}
            tableView.HierarchyLoadMode = GridChildLoadMode.ServerBind
            tableView.Columns.Add(BuildActionsColumn())
            tableView.Columns.Add(BuildUserSecurityGroupColumn())
            tableView.Columns.Add(BuildExpiresAtColumn())
            tableView.NestedViewSettings.DataSourceID = "SqlDataSource2"
            Dim relationFields As New GridRelationFields()
            relationFields.DetailKeyField = "SecurityGroupID"
            relationFields.MasterKeyField = "SecurityGroupID"
            tableView.NestedViewSettings.ParentTableRelation.Add(relationFields)
        End Sub

        ''' <summary>
        ''' Row selection is off, so clicking a row does nothing beyond the hover style. Columns can
        ''' be resized or fit to content, but only on release, not in real time, and column widths
        ''' do not resize the grid as a whole.
        ''' </summary>
        Private Sub BuildClientSettings(settings As GridClientSettings)
            settings.AllowColumnsReorder = False
            settings.EnableRowHoverStyle = True
            settings.Selecting.AllowRowSelect = False
            settings.Resizing.AllowResizeToFit = True
            settings.Resizing.AllowColumnResize = True
            settings.Resizing.AllowRowResize = False
            settings.Resizing.ResizeGridOnColumnResize = False
            settings.Resizing.ClipCellContentOnResize = False
            settings.Resizing.EnableRealTimeResize = False
        End Sub

        ''' <summary>
        ''' The duration is in milliseconds, so the filter menu collapses over 200 ms with the
        ''' OutQuint easing.
        ''' </summary>
        Private Sub BuildFilterMenu(filterMenu As GridFilterMenu)
            filterMenu.Skin = "Metro"
            filterMenu.EnableTheming = True
            filterMenu.CollapseAnimation.Type = AnimationType.OutQuint
            filterMenu.CollapseAnimation.Duration = 200
        End Sub

        ''' <summary>
        ''' AutoGenerateColumns False restricts the grid to the three columns added in
        ''' BuildMasterTableView. Ten rows show per page with the advanced pager. The master table,
        ''' client settings and filter menu are configured by helper methods that change the grid's
        ''' existing sub-objects in place.
        ''' </summary>
        Private Function BuildRadGrid1() As RadGrid
            Dim grid As New RadGrid()
            RadGrid1 = grid
            grid.ApplyStyleSheetSkin(Me)
            grid.ID = "RadGrid1"
            grid.AllowPaging = True
            grid.AllowSorting = True
            grid.Skin = "Metro"
            grid.AutoGenerateColumns = False
            CType(grid, IAttributeAccessor).SetAttribute("AllowColumnResize", "True")
            grid.ShowStatusBar = True
            grid.EnableLinqExpressions = False
            grid.PageSize = 10
            grid.PagerStyle.Mode = GridPagerMode.Advanced
            BuildMasterTableView(grid.MasterTableView)
            grid.GroupingSettings.CaseSensitive = False
            BuildClientSettings(grid.ClientSettings)
            BuildFilterMenu(grid.FilterMenu)
            Return grid
        End Function

        Private Function BuildSqlDataSource2() As SqlDataSource
            Dim dataSource As New SqlDataSource()
            SqlDataSource2 = dataSource
            dataSource.ID = "SqlDataSource2"
            dataSource.ProviderName = ConnectionStringsExpressionBuilder.GetConnectionStringProviderName("PasswordstateConnectionString")
            dataSource.SelectCommand = "SELECT SecurityGroupsMembership.SecurityGroupID, UserAccounts.UserID, UserAccounts.FirstName, UserAccounts.Surname FROM [UserAccounts] INNER JOIN [SecurityGroupsMembership] on SecurityGroupsMembership.UserID = UserAccounts.UserID WHERE SecurityGroupID=@SecurityGroupID ORDER BY FirstName, Surname"
            Dim groupParameter As New WebControls.Parameter()
            groupParameter.Name = "SecurityGroupID"
            dataSource.SelectParameters.Add(groupParameter)
            dataSource.ConnectionString = Convert.ToString(ConnectionStringsExpressionBuilder.GetConnectionString("PasswordstateConnectionString"), CultureInfo.CurrentCulture)
            Return dataSource
        End Function

        ''' <summary>
        ''' CausesValidation False lets the link post back without running page validators.
        ''' </summary>
        Private Function BuildBackButton() As LinkButton
            Dim returnButton As New LinkButton()
            BackButton = returnButton
            returnButton.ApplyStyleSheetSkin(Me)
            returnButton.ID = "BackButton"
            returnButton.CssClass = "stLink"
            returnButton.CausesValidation = False
            Dim parser As IParserAccessor = returnButton
            parser.AddParsedSubObject(New LiteralControl("Return to Privileged Accounts Screen"))
            Return returnButton
        End Function

        ''' <summary>
        ''' Like BackButton, this link skips validation. Its click behaviour is handled by the
        ''' page's other code.
        ''' </summary>
        Private Function BuildGrantPermissionsButton() As LinkButton
            Dim grantButton As New LinkButton()
            GrantPermissionsButton = grantButton
            grantButton.ApplyStyleSheetSkin(Me)
            grantButton.ID = "GrantPermissionsButton"
            grantButton.CssClass = "stLink"
            grantButton.CausesValidation = False
            grantButton.ToolTip = "Click to grant additional permissions"
            Dim parser As IParserAccessor = grantButton
            parser.AddParsedSubObject(New LiteralControl("Grant New Permissions"))
            Return grantButton
        End Function

        ''' <summary>
        ''' Value is what the page reads after the combo box posts back. Text and image are for
        ''' display only.
        ''' </summary>
        Private Function BuildLayoutActionItem(text As String, value As String, imageUrl As String) As RadComboBoxItem
            Dim actionItem As New RadComboBoxItem()
            actionItem.ApplyStyleSheetSkin(Me)
            actionItem.Text = text
            actionItem.Value = value
            actionItem.ImageUrl = imageUrl
            Return actionItem
        End Function

        ''' <summary>
        ''' AutoPostBack posts on every selection change, and the client function
        ''' GridActionsIndexChanging runs first. The first item is an italic header with no Value.
        ''' The rest carry "Save" or a record count, where "0" is the item labelled "Reset to All
        ''' Records".
        ''' </summary>
        Private Function BuildGridActionsComboBox() As RadComboBox
            Dim actionsComboBox As New RadComboBox()
            GridActionsComboBox = actionsComboBox
            actionsComboBox.ApplyStyleSheetSkin(Me)
            actionsComboBox.ID = "GridActionsComboBox"
            actionsComboBox.Skin = "Metro"
            actionsComboBox.Width = New Unit(160, UnitType.Pixel)
            actionsComboBox.AutoPostBack = True
            actionsComboBox.OnClientSelectedIndexChanging = "GridActionsIndexChanging"
            Dim headerItem As New RadComboBoxItem()
            headerItem.ApplyStyleSheetSkin(Me)
            headerItem.Text = "Grid Layout Actions..."
            headerItem.Font.Italic = True
            actionsComboBox.Items.Add(headerItem)
            ' These image URLs start with "/" rather than "~/", so they are emitted as
            ' root-relative paths.
            actionsComboBox.Items.Add(BuildLayoutActionItem("Save Grid Layout", "Save", "/images/black-save-16.png"))
            actionsComboBox.Items.Add(BuildLayoutActionItem("Reset to 10 Records", "10", "/images/black-bars-10-16.png"))
            actionsComboBox.Items.Add(BuildLayoutActionItem("Reset to 20 Records", "20", "/images/black-bars-20-16.png"))
            actionsComboBox.Items.Add(BuildLayoutActionItem("Reset to 30 Records", "30", "/images/black-bars-30-16.png"))
            actionsComboBox.Items.Add(BuildLayoutActionItem("Reset to 40 Records", "40", "/images/black-bars-40-16.png"))
            actionsComboBox.Items.Add(BuildLayoutActionItem("Reset to 50 Records", "50", "/images/black-bars-50-16.png"))
            actionsComboBox.Items.Add(BuildLayoutActionItem("Reset to All Records", "0", "/images/black-bars-all-16.png"))
            Return actionsComboBox
        End Function

        Private Function BuildGridActions() As HtmlGenericControl
            Dim actionsDiv As New HtmlGenericControl("div")
            GridActions = actionsDiv
            actionsDiv.ID = "GridActions"
            CType(actionsDiv, IAttributeAccessor).SetAttribute("style", "display:inline;")
            Dim parser As IParserAccessor = actionsDiv
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            parser.AddParsedSubObject(BuildGridActionsComboBox())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            Return actionsDiv
        End Function

        ''' <summary>
        ''' The panel holds all visible page content at full width and height: the title, the
        ''' description code block, the grid, the members data source, and the link row with the
        ''' layout combo box. SqlDataSource2 is added after the grid but inside the same panel, so
        ''' the grid's nested view can find it by ID.
        ''' </summary>
        Private Function BuildMainPanel() As RadAjaxPanel
            Dim panel As New RadAjaxPanel()
            MainPanel = panel
            panel.ApplyStyleSheetSkin(Me)
            panel.ID = "MainPanel"
            panel.Width = New Unit(100, UnitType.Percentage)
            panel.Height = New Unit(100, UnitType.Percentage)
            panel.CssClass = "mainPanel"
            Dim parser As IParserAccessor = panel
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        <div id=""innerPageContainer"" class=""innerPageContainer"" style=""overflow: visible;"">" & vbCrLf & "            <div id=""paddingContainer"" class=""paddingContainer"">" & vbCrLf & "    <div class=""title"">"))
            parser.AddParsedSubObject(BuildImage2())
            parser.AddParsedSubObject(New LiteralControl("&nbsp;&nbsp;Privileged Account Credential Permissions</div> " & vbCrLf & "    <div class=""line"" style=""width: 350px;""></div>  " & vbCrLf & vbCrLf & "    "))
            parser.AddParsedSubObject(BuildRadCodeBlock3())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "                    " & vbCrLf & "    <!-- HierarchyLoadMode is required as part of MasterTableView so the expand/collapse images show for the Security Groups rows -->" & vbCrLf & "    "))
            parser.AddParsedSubObject(BuildRadGrid1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & " "))
            parser.AddParsedSubObject(BuildSqlDataSource2())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<div style=""margin-top: 8px;"">" & vbCrLf & "    <div style=""float: left;"">" & vbCrLf & "        "))
            parser.AddParsedSubObject(BuildBackButton())
            parser.AddParsedSubObject(New LiteralControl("&nbsp;|&nbsp;" & vbCrLf & "    </div>" & vbCrLf & "    <div style=""float: left;"">" & vbCrLf & "        "))
            parser.AddParsedSubObject(BuildGrantPermissionsButton())
            parser.AddParsedSubObject(New LiteralControl("&nbsp;|&nbsp;" & vbCrLf & "    </div>" & vbCrLf & "    "))
            parser.AddParsedSubObject(BuildGridActions())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</div>" & vbCrLf & "      </div>      " & vbCrLf & "</div>" & vbCrLf & "        "))
            Return panel
        End Function

        ''' <summary>
        ''' The hidden field, script manager and AJAX manager are added before the main panel. The
        ''' Telerik script manager must be in the form ahead of the AJAX-enabled controls that
        ''' depend on it.
        ''' </summary>
        Private Function BuildForm1() As HtmlForm
            Dim pageForm As New HtmlForm()
            form1 = pageForm
            pageForm.ID = "form1"
            Dim parser As IParserAccessor = pageForm
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            parser.AddParsedSubObject(BuildHdnBtnPostback())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            parser.AddParsedSubObject(BuildRadScriptManager1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            parser.AddParsedSubObject(BuildRadAjaxManager1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "     <div id=""outerPageContainer"" class=""outerPageContainer"">" & vbCrLf & "        "))
            parser.AddParsedSubObject(BuildMainPanel())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        <!-- popupmessage is used to display a message from the bottom of the screen informing the user of certain progress to their actions -->" & vbCrLf & "        " & vbCrLf & "    </div>" & vbCrLf))
            Return pageForm
        End Function

        ''' <summary>
        ''' View state is always encrypted for this page. InitializeCulture runs before any control
        ''' is created, so culture-dependent formatting in later binding uses the request's culture.
        ''' The doctype, html, head, body and form are added in document order.
        ''' </summary>
        Private Sub BuildControlTree(target As admin_privilegedaccounts_permissions_aspx)
            target.ViewStateEncryptionMode = ViewStateEncryptionMode.Always
            InitializeCulture()
            Dim parser As IParserAccessor = target
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            parser.AddParsedSubObject(BuildHead1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            parser.AddParsedSubObject(BuildForm1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        ''' <summary>
        ''' The string resource pointer is set before the tree is built and rendered, because the
        ''' code block delegates write slices of that resource. Request.ValidateInput switches on
        ''' validation of request collections for the rest of the request, after the control tree
        ''' exists.
        ''' </summary>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            Me.SetStringResourcePointer(_stringResource, 0)
            BuildControlTree(Me)
            AddWrappedFileDependencies(_fileDependencies)
            Request.ValidateInput()
        End Sub

        Public Overrides Function GetTypeHashCode() As Integer
            Return 1996173749
        End Function

        Public Overrides Sub ProcessRequest(context As HttpContext)
            MyBase.ProcessRequest(context)
        End Sub
    End Class
End Namespace
