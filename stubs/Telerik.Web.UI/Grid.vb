' Stand-in for Telerik UI for ASP.NET AJAX's RadGrid, which no registry serves: a plain table built
' from System.Web's controls, with only the members that the page uses.
Namespace Telerik.Web.UI

    Public Enum GridItemType
        Item
        NestedView
    End Enum

    Public Enum GridPagerMode
        Advanced
    End Enum

    Public Enum GridChildLoadMode
        ServerBind
    End Enum

    Public Enum AnimationType
        OutQuint
    End Enum

    Public Class GridNeedDataSourceEventArgs
        Inherits EventArgs
    End Class

    Public Class GridItemEventArgs
        Inherits EventArgs

        Public ReadOnly Property Item As GridItem

        Public Sub New(item As GridItem)
            Me.Item = item
        End Sub
    End Class

    ''' <summary>A row of the grid: the naming and binding container of the controls in its cells.</summary>
    Public Class GridItem
        Inherits TableRow
        Implements INamingContainer, IDataItemContainer

        Public Property OwnerTableView As GridTableView
        Public Property DataItem As Object Implements IDataItemContainer.DataItem
        Public Property ItemIndex As Integer Implements IDataItemContainer.DataItemIndex, IDataItemContainer.DisplayIndex
        Friend ReadOnly CellsByName As New Dictionary(Of String, TableCell)

        Friend Function AddCell(uniqueName As String) As TableCell
            Dim cell As New TableCell()
            Cells.Add(cell)
            CellsByName(uniqueName) = cell
            Return cell
        End Function
    End Class

    Public Class GridEditableItem
        Inherits GridItem

        Public Function GetDataKeyValue(keyName As String) As Object
            Return OwnerTableView.DataKeyValues(ItemIndex)(keyName)
        End Function
    End Class

    Public Class GridDataItem
        Inherits GridEditableItem

        Default Public ReadOnly Property Item(uniqueName As String) As TableCell
            Get
                Return CellsByName(uniqueName)
            End Get
        End Property
    End Class

    Public Class GridNestedViewItem
        Inherits GridItem

        Public Property ParentItem As GridDataItem
    End Class

    Public Class GridTemplateColumn
        Public Property ItemTemplate As ITemplate
        Public Property UniqueName As String
        Public Property HeaderText As String
        Public Property HeaderTooltip As String
        Public Property DataField As String
        Public Property SortExpression As String
        Public Property DataType As Type
        Public Property AllowFiltering As Boolean = True
        Public Property Reorderable As Boolean = True
        Public ReadOnly Property HeaderStyle As New TableItemStyle()
        Public ReadOnly Property ItemStyle As New TableItemStyle()
    End Class

    Public Class GridRelationFields
        Public Property DetailKeyField As String
        Public Property MasterKeyField As String
    End Class

    Public Class GridNestedViewSettings
        Public Property DataSourceID As String
        Public ReadOnly Property ParentTableRelation As New List(Of GridRelationFields)
    End Class

    Public Class GridTableView
        Public Property DataKeyNames As String()
        Public Property ClientDataKeyNames As String()
        Public Property HierarchyLoadMode As GridChildLoadMode
        Public Property NestedViewTemplate As ITemplate
        Public ReadOnly Property Columns As New List(Of GridTemplateColumn)
        Public ReadOnly Property NestedViewSettings As New GridNestedViewSettings()
        Public ReadOnly Property SortExpressions As New ArrayList()
        Public ReadOnly Property GroupByExpressions As New ArrayList()
        ''' <summary>The values of DataKeyNames, one table a row, by ItemIndex.</summary>
        Public ReadOnly Property DataKeyValues As New List(Of Hashtable)
        Friend ReadOnly Items As New List(Of GridItem)

        Public Function GetItems(itemType As GridItemType) As GridItem()
            Return Items.FindAll(Function(item) (TypeOf item Is GridNestedViewItem) = (itemType = GridItemType.NestedView)).ToArray()
        End Function
    End Class

    Public Class GridPagerStyle
        Public Property Mode As GridPagerMode
    End Class

    Public Class GridGroupingSettings
        Public Property CaseSensitive As Boolean
    End Class

    Public Class GridSelecting
        Public Property AllowRowSelect As Boolean
    End Class

    Public Class GridResizing
        Public Property AllowResizeToFit As Boolean
        Public Property AllowColumnResize As Boolean
        Public Property AllowRowResize As Boolean
        Public Property ResizeGridOnColumnResize As Boolean
        Public Property ClipCellContentOnResize As Boolean
        Public Property EnableRealTimeResize As Boolean
    End Class

    Public Class GridClientSettings
        Public Property AllowColumnsReorder As Boolean
        Public Property EnableRowHoverStyle As Boolean
        Public ReadOnly Property Selecting As New GridSelecting()
        Public ReadOnly Property Resizing As New GridResizing()
    End Class

    Public Class AnimationSettings
        Public Property Type As AnimationType
        Public Property Duration As Integer
    End Class

    ''' <summary>The grid's filter menu: one item a filter function.</summary>
    Public Class GridFilterMenu
        Inherits RadMenu

        Public ReadOnly Property CollapseAnimation As New AnimationSettings()

        Public Sub New()
            For Each name In {"NoFilter", "Contains", "DoesNotContain", "StartsWith", "EndsWith", "EqualTo", "NotEqualTo", "GreaterThan", "LessThan", "GreaterThanOrEqualTo", "LessThanOrEqualTo", "Between", "NotBetween", "IsEmpty", "NotIsEmpty", "IsNull", "NotIsNull"}
                Items.Add(New RadMenuItem() With {.Text = name})
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Asks for its data (NeedDataSource) on first render, on Rebind and on each postback before the
    ''' postback events, and builds a row per record of the current page, each followed by its nested
    ''' view.
    ''' </summary>
    Public Class RadGrid
        Inherits WebControl
        Implements INamingContainer, IPostBackEventHandler

        Public Event NeedDataSource(sender As Object, e As GridNeedDataSourceEventArgs)
        Public Event ItemDataBound(sender As Object, e As GridItemEventArgs)

        Public Property Skin As String
        ''' <summary>
        ''' In this stub, the sort, filter and group settings are stored but never applied, so rows
        ''' keep the data source's order. RadGrid sorts, filters and groups them.
        ''' </summary>
        Public Property AllowSorting As Boolean
        Public Property AutoGenerateColumns As Boolean
        Public Property ShowStatusBar As Boolean
        Public Property EnableLinqExpressions As Boolean
        Public Property DataSource As Object
        Public ReadOnly Property MasterTableView As New GridTableView()
        Public ReadOnly Property PagerStyle As New GridPagerStyle()
        Public ReadOnly Property GroupingSettings As New GridGroupingSettings()
        Public ReadOnly Property ClientSettings As New GridClientSettings()
        Public ReadOnly Property FilterMenu As New GridFilterMenu()
        Private bound As Boolean
        Private pageCount As Integer

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Table)
        End Sub

        Public Property AllowPaging As Boolean
            Get
                Return ViewState("AllowPaging")
            End Get
            Set(value As Boolean)
                ViewState("AllowPaging") = value
            End Set
        End Property

        ''' <summary>
        ''' An unset PageSize is 0 in this stub, unlike RadGrid, whose default is 10.
        ''' </summary>
        Public Property PageSize As Integer
            Get
                Return ViewState("PageSize")
            End Get
            Set(value As Integer)
                ViewState("PageSize") = value
            End Set
        End Property

        Public Property CurrentPageIndex As Integer
            Get
                Return ViewState("CurrentPageIndex")
            End Get
            Set(value As Integer)
                ViewState("CurrentPageIndex") = value
            End Set
        End Property

        ''' <summary>
        ''' This stub asks for data again on every postback, before the postback events run. RadGrid
        ''' instead restores its rows from view state and raises NeedDataSource only when it must
        ''' rebind, such as for paging or Rebind.
        ''' </summary>
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            If Page.IsPostBack Then Rebind()
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            If Not bound Then Rebind()
            MyBase.OnPreRender(e)
        End Sub

        Public Sub Rebind()
            bound = True
            RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs())
            Dim table = MasterTableView
            Controls.Clear()
            table.Items.Clear()
            table.DataKeyValues.Clear()
            ' This stub accepts only a data source that implements IListSource, such as a
            ' DataTable. RadGrid also binds any IEnumerable.
            Dim rows = CType(DataSource, IListSource).GetList().Cast(Of Object)().ToList()
            pageCount = 1
            If AllowPaging Then
                pageCount = Math.Max(1, (rows.Count + PageSize - 1) \ PageSize)
                CurrentPageIndex = Math.Min(CurrentPageIndex, pageCount - 1)
                rows = rows.Skip(CurrentPageIndex * PageSize).Take(PageSize).ToList()
            End If
            For index = 0 To rows.Count - 1
                Dim item As New GridDataItem() With {.ID = "i" & index, .ItemIndex = index, .DataItem = rows(index), .OwnerTableView = table}
                table.DataKeyValues.Add(New Hashtable())
                For Each key In table.DataKeyNames
                    table.DataKeyValues(index)(key) = DataBinder.Eval(rows(index), key)
                Next
                Controls.Add(item)
                table.Items.Add(item)
                If table.NestedViewTemplate IsNot Nothing Then
                    item.AddCell("ExpandColumn").Controls.Add(New LiteralControl("<span class=""rgExpand"" onclick=""var r=this.parentNode.parentNode.nextElementSibling;r.hidden=!r.hidden""></span>"))
                End If
                For Each column In table.Columns
                    Dim cell = item.AddCell(column.UniqueName)
                    cell.ApplyStyle(column.ItemStyle)
                    column.ItemTemplate.InstantiateIn(cell)
                Next
                item.DataBind()
                RaiseEvent ItemDataBound(Me, New GridItemEventArgs(item))
                If table.NestedViewTemplate IsNot Nothing Then BindNestedView(item)
            Next
        End Sub

        ''' <summary>
        ''' The nested view gets its own copy of the data source that NestedViewSettings names, with
        ''' each relation's detail parameter set from the parent row, so that the controls inside it
        ''' that name the same source list the same rows.
        ''' </summary>
        Private Sub BindNestedView(parent As GridDataItem)
            Dim settings = MasterTableView.NestedViewSettings
            Dim source = CType(NamingContainer.FindControl(settings.DataSourceID), SqlDataSource)
            Dim detail As New SqlDataSource(source.ProviderName, source.ConnectionString, source.SelectCommand) With {.ID = source.ID}
            For Each relation In settings.ParentTableRelation
                detail.SelectParameters.Add(relation.DetailKeyField, DataBinder.Eval(parent.DataItem, relation.MasterKeyField).ToString())
            Next
            Dim nested As New GridNestedViewItem() With {.ID = "n" & parent.ItemIndex, .ItemIndex = parent.ItemIndex, .ParentItem = parent, .OwnerTableView = MasterTableView}
            Controls.Add(nested)
            MasterTableView.Items.Add(nested)
            Dim cell = nested.AddCell("NestedView")
            cell.ColumnSpan = MasterTableView.Columns.Count + 1
            cell.Controls.Add(detail)
            nested.DataItem = detail.Select(DataSourceSelectArguments.Empty).Cast(Of Object)().FirstOrDefault()
            MasterTableView.NestedViewTemplate.InstantiateIn(cell)
            nested.DataBind()
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            writer.Write("<tr>")
            If MasterTableView.NestedViewTemplate IsNot Nothing Then writer.Write("<th></th>")
            For Each column In MasterTableView.Columns
                writer.Write("<th title=""{0}"">{1}</th>", HttpUtility.HtmlAttributeEncode(column.HeaderTooltip), HttpUtility.HtmlEncode(column.HeaderText))
            Next
            writer.Write("</tr>")
            MyBase.RenderContents(writer)
            If pageCount > 1 Then
                writer.Write("<tr><td colspan=""{0}"" class=""rgPager"">", MasterTableView.Columns.Count + 1)
                For index = 0 To pageCount - 1
                    ' This stub's pager shows page-number links only, whatever PagerStyle.Mode
                    ' says. RadGrid's Advanced pager also has page-size and go-to-page boxes.
                    writer.Write(If(index = CurrentPageIndex, "<span>{1}</span> ", "<a href=""javascript:{0}"">{1}</a> "), Page.ClientScript.GetPostBackEventReference(Me, index.ToString()), index + 1)
                Next
                writer.Write("</td></tr>")
            End If
        End Sub

        ''' <summary>A page link's postback: the argument is the page index.</summary>
        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            CurrentPageIndex = CInt(eventArgument)
            Rebind()
        End Sub
    End Class

End Namespace
