' Stand-in for Telerik UI for ASP.NET AJAX's menu, combo box, tooltip and ajax controls, which no
' registry serves: plain server controls built on System.Web's, with only the members that the page
' uses. Full postbacks stand in for partial updates.
<Assembly: WebResource("Telerik.Web.UI.Skins.Metro.Common.radActionsSprite.png", "image/png")>

Namespace Telerik.Web

    Public Class SkinRegistrar
        Public Shared Function GetWebResourceUrl(page As Page, type As Type, name As String) As String
            Return page.ClientScript.GetWebResourceUrl(type, name)
        End Function
    End Class

End Namespace

Namespace Telerik.Web.UI

    Public Enum ToolTipRelativeDisplay
        Element
    End Enum

    Public Enum ToolTipPosition
        BottomCenter
    End Enum

    Friend Module ClientScripts
        ''' <summary>
        ''' Writes radClick once per page: it calls the client handler named by handler with
        ''' (sender, args), where args.get_item() has get_text() and get_value() and
        ''' args.set_cancel(true) stops the postback, then posts back unless cancelled.
        ''' </summary>
        Public Sub RegisterClick(page As Page)
            page.ClientScript.RegisterClientScriptBlock(GetType(ClientScripts), "radClick", "function radClick(handler,sender,text,value,postBack){var cancel=false,args={get_item:function(){return{get_text:function(){return text},get_value:function(){return value}}},set_cancel:function(c){cancel=c}};if(handler)window[handler](sender,args);if(!cancel)postBack();return false}", True)
        End Sub

        Public Function Quote(text As String) As String
            Return "'" & HttpUtility.JavaScriptStringEncode(text) & "'"
        End Function
    End Module

    Public Class RadCodeBlock
        Inherits Control
    End Class

    Public Class RadAjaxPanel
        Inherits Panel
    End Class

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class AjaxUpdatedControl
        Public Property ControlID As String
        Public Property UpdatePanelRenderMode As UpdatePanelRenderMode
    End Class

    Public Class AjaxSetting
        Public Property AjaxControlID As String
        Public ReadOnly Property UpdatedControls As New List(Of AjaxUpdatedControl)
    End Class

    Public Class AjaxRequestEventArgs
        Inherits EventArgs

        Public ReadOnly Property Argument As String

        Public Sub New(argument As String)
            Me.Argument = argument
        End Sub
    End Class

    ''' <summary>Raises AjaxRequest for the postback that the client's $find(ClientID).ajaxRequest(argument) makes.</summary>
    Public Class RadAjaxManager
        Inherits WebControl
        Implements IPostBackEventHandler

        Public Event AjaxRequest(sender As Object, e As AjaxRequestEventArgs)
        Public ReadOnly Property AjaxSettings As New List(Of AjaxSetting)

        ''' <summary>Registered at load, so that the page's own startup scripts come after it.</summary>
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Dim postBack = Page.ClientScript.GetPostBackEventReference(Me, "").Replace("''", "argument||''")
            ScriptManager.RegisterStartupScript(Me, GetType(RadAjaxManager), ClientID, "Sys.Application.addComponent({get_id:function(){return " & Quote(ClientID) & "},ajaxRequest:function(argument){" & postBack & "}});", True)
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub

        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            RaiseEvent AjaxRequest(Me, New AjaxRequestEventArgs(eventArgument))
        End Sub
    End Class

    Public Class MenuItemGroupSettings
        Public Property OffsetX As Integer
        Public Property OffsetY As Integer
    End Class

    Public Class RadMenuItem
        Inherits WebControl

        Public Property Text As String = ""
        Public Property Value As String = ""
        Public Property ImageUrl As String
        Public Property HoveredImageUrl As String
        Public Property ExpandedImageUrl As String
        Public Property FocusedCssClass As String
        Public Property PostBack As Boolean = True
        Public ReadOnly Property GroupSettings As New MenuItemGroupSettings()
        Public ReadOnly Property Items As New List(Of RadMenuItem)
    End Class

    Public Class RadMenuEventArgs
        Inherits EventArgs

        Public ReadOnly Property Item As RadMenuItem

        Public Sub New(item As RadMenuItem)
            Me.Item = item
        End Sub
    End Class

    ''' <summary>
    ''' Shows each root item's image; a click on it opens the item's visible children as links, which
    ''' post back to raise ItemClick unless OnClientItemClicking cancels. A disabled item has no link.
    ''' </summary>
    Public Class RadMenu
        Inherits WebControl
        Implements IPostBackEventHandler

        Public Event ItemClick(sender As Object, e As RadMenuEventArgs)
        Public Property Skin As String
        Public Property OnClientItemClicking As String
        Public Property ClickToOpen As Boolean
        Public ReadOnly Property Items As New List(Of RadMenuItem)

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Public Function FindItemByText(text As String) As RadMenuItem
            Return FindItem(Items, text)
        End Function

        Private Shared Function FindItem(items As List(Of RadMenuItem), text As String) As RadMenuItem
            For Each item In items
                Dim found = If(item.Text = text, item, FindItem(item.Items, text))
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            RegisterClick(Page)
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            For Each root In Items
                writer.Write("<img src=""{0}"" alt="""" onclick=""var list=this.nextSibling;list.hidden=!list.hidden"" /><ul hidden>", ResolveUrl(root.ImageUrl))
                For Each item In root.Items.Where(Function(child) child.Visible)
                    Dim text = HttpUtility.HtmlEncode(item.Text)
                    If item.Enabled Then
                        Dim click = String.Format("return radClick({0},this,{1},{2},function(){{{3}}})", Quote(OnClientItemClicking), Quote(item.Text), Quote(item.Value), Page.ClientScript.GetPostBackEventReference(Me, item.Text))
                        writer.Write("<li><a href=""#"" onclick=""{0}"" onmouseover=""this.className='{1}'"" onmouseout=""this.className=''"">{2}</a></li>", HttpUtility.HtmlAttributeEncode(click), item.FocusedCssClass, text)
                    Else
                        writer.Write("<li class=""rmDisabled"">{0}</li>", text)
                    End If
                Next
                writer.Write("</ul>")
            Next
        End Sub

        ''' <summary>A link's postback: the argument is the item's text.</summary>
        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            RaiseEvent ItemClick(Me, New RadMenuEventArgs(FindItemByText(eventArgument)))
        End Sub
    End Class

    Public Class RadComboBoxItem
        Inherits WebControl

        Public Property Text As String = ""
        Public Property Value As String = ""
        Public Property ImageUrl As String
    End Class

    Public Class RadComboBoxSelectedIndexChangedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' A select of its items. With AutoPostBack a change calls OnClientSelectedIndexChanging, then posts
    ''' back unless cancelled; SelectedIndexChanged is raised when the posted value differs from the one
    ''' rendered.
    ''' </summary>
    Public Class RadComboBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Event SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs)
        Public Property Skin As String
        Public Property AutoPostBack As Boolean
        Public Property OnClientSelectedIndexChanging As String
        Public ReadOnly Property Items As New List(Of RadComboBoxItem)

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Select)
        End Sub

        ''' <summary>The chosen item's index: the first item, as a browser shows a select with none chosen.</summary>
        Private Property SelectedIndex As Integer
            Get
                Return ViewState("SelectedIndex")
            End Get
            Set(value As Integer)
                ViewState("SelectedIndex") = value
            End Set
        End Property

        ''' <summary>The chosen item's value; setting a value that no item has chooses the first item.</summary>
        Public Property SelectedValue As String
            Get
                Return Items(SelectedIndex).Value
            End Get
            Set(value As String)
                SelectedIndex = Math.Max(0, Items.FindIndex(Function(item) item.Value = value))
            End Set
        End Property

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            RegisterClick(Page)
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            If AutoPostBack Then
                writer.AddAttribute("onchange", String.Format("radClick({0},this,this.options[this.selectedIndex].text,this.value,function(){{{1}}})", Quote(OnClientSelectedIndexChanging), Page.ClientScript.GetPostBackEventReference(Me, "")))
            End If
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            For Each item In Items
                writer.Write("<option value=""{0}""{1}>{2}</option>", HttpUtility.HtmlAttributeEncode(item.Value), If(Items.IndexOf(item) = SelectedIndex, " selected", ""), HttpUtility.HtmlEncode(item.Text))
            Next
        End Sub

        Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim rendered = SelectedIndex
            SelectedValue = postCollection(postDataKey)
            Return SelectedIndex <> rendered
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs())
        End Sub
    End Class

    ''' <summary>Shows its content as the tooltip of the control that TargetControlID names in its naming container.</summary>
    Public Class RadToolTip
        Inherits Control

        Public Property TargetControlID As String
        Public Property RelativeTo As ToolTipRelativeDisplay
        Public Property Position As ToolTipPosition
        Public Property Skin As String
        Public Property AutoCloseDelay As Integer

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            Dim content As New IO.StringWriter()
            RenderChildren(New HtmlTextWriter(content))
            CType(NamingContainer.FindControl(TargetControlID), IAttributeAccessor).SetAttribute("title", HttpUtility.HtmlDecode(content.ToString()))
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

End Namespace
