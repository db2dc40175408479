Imports System.Drawing
Imports QuabeTor.Server.Web

Namespace Ui

  Friend Class Table
    Inherits SizableControl
#Region "Constructor"
    ''' <summary>
    ''' Instantiates a new <see cref="Table"/> instance.
    ''' </summary>
    ''' <param name="pColumns">The <see cref="TableColumn" />'s that will be displayed in this <see cref="Table" />.</param>
    Friend Sub New(ByVal ParamArray pColumns As TableColumn())
      ' The order of these four children is fixed. FilterField, FilterFieldMarginBlock, HeaderRow
      ' and DataRowContainer read them back by index 0 to 3, so inserting or reordering a child
      ' breaks those accessors.
      ChildComponents.AddItems(
        New TextField("Filter"),    ' 0 - Filter Field
        New Block(ComponentLength.FromAbsolute(1), ComponentLength.FromAbsolute(10)),   ' 1 - Spacer
        New TableRow(String.Empty, Nothing),  ' 2 - Header Row
        New TableDataRowContainer   ' 3 - Data Row Container
      )

      ' 0 - Filter Field
      With Me.FilterField
        ' Filtering stays off until SupportsFiltering is set, which shows this field and its
        ' spacer together.
        .Visible = False
        ' The script call carries this table's Id, taken at construction time, so the browser can
        ' tell which table the typed filter text applies to.
        .OnInputJavaScriptEventHandler = "Base_Table_Function_Filtering_ApplyFilter(this,'" & Me.Id.ToString & "');"
      End With

      ' 1 Spacer
      Me.FilterFieldMarginBlock.Visible = False

      ' Fields
      Me._Columns = pColumns

      ' Properties.
      Me.Width = ComponentLength.FromPercentage(100)
      Me.Height = ComponentLength.FromPercentage(100)

      ' Header cells.
      For Each qColumn As TableColumn In Me.Columns
        ' Header cells are added in column order. TableCell looks up its width and alignment by
        ' its index in the row, so cell index i must match Columns(i) in every row.
        Me.HeaderRow.Cells.Add(New TableHeaderCell(qColumn))
      Next
      ' The default sort column and order.
      For iIndex As Int32 = 0 To Me.Columns.Count - 1
        If Me.Columns(iIndex).AllowSorting Then
          Me.Sort(Me.Columns(iIndex), SortOrder.Ascending)
          Exit For
        End If
      Next
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised when a row in this table has been clicked.
    ''' </summary>
    Friend Event RowClicked(ByVal pSender As String)
    ''' <summary>
    ''' Raised when a button in a <see cref="Table" /> cell has been clicked.
    ''' </summary>
    ''' <param name="pSender">The control name.</param>
    ''' <param name="pData">The control data, e.g. row key.</param>
    Friend Event CellButtonClicked(ByVal pSender As String, ByVal pData As String)
#End Region

#Region "Attributes"
    ''' <summary>
    ''' Gets the <see cref="TextField" /> for filtering.
    ''' </summary>
    Private ReadOnly Property FilterField As TextField
      Get
        ' Index 0 by the child order set in the constructor.
        Return Me.ChildComponents(0).CastAs(Of TextField)
      End Get
    End Property
    ''' <summary>
    ''' Gets the <see cref="Block" /> for the filter field margin.
    ''' </summary>
    Private ReadOnly Property FilterFieldMarginBlock As Block
      Get
        Return Me.ChildComponents(1).CastAs(Of Block)
      End Get
    End Property
    ''' <summary>
    ''' Gets the <see cref="TableColumn"/>'s that form the columns of this table.
    ''' </summary>
    Friend ReadOnly Property Columns As TableColumn() = Nothing
    ''' <summary>
    ''' Gets the <see cref="HeaderRow" /> of this <see cref="Table" />.
    ''' </summary>
    Private ReadOnly Property HeaderRow As TableRow
      Get
        Return Me.ChildComponents(2).CastAs(Of TableRow)
      End Get
    End Property
    ''' <summary>
    ''' Gets or sets a boolean value indicating whether the header row is displayed or not.
    ''' </summary>
    Friend Property DisplayHeaderRow As Boolean
      Get
        Return Me.HeaderRow.Visible
      End Get
      Set(value As Boolean)
        Me.HeaderRow.Visible = value
      End Set
    End Property
    ''' <summary>
    ''' Gets the <see cref="TableDataRowContainer" />
    ''' </summary>
    Private ReadOnly Property DataRowContainer As TableDataRowContainer
      Get
        Return Me.ChildComponents(3).CastAs(Of TableDataRowContainer)
      End Get
    End Property
    ''' <summary>
    ''' Gets all <see cref="TableRow" />'s that are currently added to this <see cref="Table" />.
    ''' </summary>
    Friend ReadOnly Property Rows As ComponentCollection(Of TableRow)
      Get
        Return Me.DataRowContainer.Rows
      End Get
    End Property
    ''' <summary>
    ''' The <see cref="Data.SortOrder" />.
    ''' </summary>
    Private Property SortOrder As Data.SortOrder = Data.SortOrder.None
    ''' <summary>
    ''' The sorted <see cref="TableColumn" />.
    ''' </summary>
    Private Property SortedColumn As TableColumn = Nothing
    ''' <summary>
    ''' Gets or sets a boolean value indicating whether or not filtering is supported by this <see cref="Table" />.
    ''' </summary>
    Friend Property SupportsFiltering As Boolean
      Get
        ' Reports only the field's visibility, which the setter keeps equal to the spacer's.
        Return Me.FilterField.Visible
      End Get
      Set(value As Boolean)
        Me.FilterField.Visible = value
        ' The spacer is toggled with the field, so the gap above the header only shows when the
        ' filter does.
        Me.FilterFieldMarginBlock.Visible = value
      End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Gets the box stack direction.
    ''' </summary>
    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function
    ''' <summary>
    ''' Gets the horizontal alignment of this <see cref="Table" />.
    ''' </summary>
    ''' <remarks>This method should be overridden to provide custom horizontal alignment for a <see cref="Control" /> implementation.</remarks>
    Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
      Return ControlHorizontalAlignment.Left
    End Function
    ''' <summary>
    ''' Gets the vertical alignment of this <see cref="Table" />.
    ''' </summary>
    ''' <remarks>This method should be overridden to provide custom vertical alignment for a <see cref="Control" /> implementation.</remarks>
    Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
      Return ControlVerticalAlignment.Top
    End Function
    ''' <summary>
    ''' Gets the <see cref="TableRow" /> for the specified key.
    ''' </summary>
    ''' <param name="pKey">The key.</param>
    Friend Function GetRow(pKey As String) As TableRow
      For Each qRow As TableRow In Me.Rows
        ' First match wins, so with duplicate keys the earlier row is returned. VB's = treats
        ' Nothing as an empty string, so passing Nothing matches a row whose key is "".
        If qRow.Key = pKey Then Return qRow
      Next

      Return Nothing
    End Function
    ''' <summary>
    ''' Gets the index of the column.
    ''' </summary>
    Private Function GetColumnIndex(pColumn As TableColumn) As Int32
      For iIndex As Int32 = 0 To Me.Columns.Count - 1
        If Me.Columns(iIndex) Is pColumn Then Return iIndex
      Next

      ' Int32.MinValue is returned when pColumn is not one of Columns. Matching is by reference,
      ' not by title.
      Return Int32.MinValue
    End Function
    ''' <summary>
    ''' Sorts this <see cref="Table" /> by the specified <see cref="TableColumn" /> and <see cref="SortOrder" />.
    ''' </summary>
    Friend Sub Sort(pColumn As TableColumn, pSortOrder As Data.SortOrder)
      ' Every child of the header row must be a TableHeaderCell, or the For Each cast fails.
      For Each qHeaderCell As TableHeaderCell In Me.HeaderRow.ChildComponents
        ' This clears the symbols of the previously sorted column first. When it is the same
        ' column as pColumn, the next check sets them again. Passing SortOrder.None only clears
        ' them.
        If qHeaderCell.Column Is Me.SortedColumn Then
          qHeaderCell.SortedAscendingSymbol.Visible = False
          qHeaderCell.SortedDescendingSymbol.Visible = False
        End If
        If qHeaderCell.Column Is pColumn Then
          Select Case pSortOrder
            Case SortOrder.Ascending
              qHeaderCell.SortedAscendingSymbol.Visible = True
              qHeaderCell.SortedDescendingSymbol.Visible = False
            Case SortOrder.Descending
              qHeaderCell.SortedAscendingSymbol.Visible = False
              qHeaderCell.SortedDescendingSymbol.Visible = True
          End Select
        End If
      Next

      ' This runs before SortedColumn and SortOrder change below.
      Me.ForceUpdate()

      ' Stored after the loop, because the loop above compares against the column that was sorted
      ' before.
      Me.SortedColumn = pColumn
      Me.SortOrder = pSortOrder
    End Sub
#End Region

#Region "Raisers"
    ''' <summary>
    ''' Raises the <see cref="CellButtonClicked" /> event.
    ''' </summary>
    Private Sub RaiseCellButtonClickedEvent(pSender As String, pData As String)
      ' This is private but is called from the nested TableButtonCell, which can reach private
      ' members of Table.
      RaiseEvent CellButtonClicked(pSender, pData)
    End Sub
#End Region

#Region "Types"
    ''' <summary>
    ''' Represents a column within a <see cref="Table" />.
    ''' </summary>
    Friend Class TableColumn
#Region "Constructor"
      Friend Sub New(pTitle As String, pWidth As ComponentLength, pAlignment As ControlHorizontalAlignment, pAllowSorting As Boolean)
        Me._Title = pTitle
        Me._Width = pWidth
        Me._Alignment = pAlignment
        Me._AllowSorting = pAllowSorting
      End Sub
      Friend Sub New(pTitle As String, pWidth As ComponentLength, pAlignment As ControlHorizontalAlignment)
        Me.New(pTitle, pWidth, pAlignment, False)
      End Sub
#End Region
#Region "Attributes"
      ''' <summary>
      ''' Gets the title.
      ''' </summary>
      Friend ReadOnly Property Title As String = String.Empty
      ''' <summary>
      ''' Gets the width.
      ''' </summary>
      Friend ReadOnly Property Width As ComponentLength = Nothing
      ''' <summary>
      ''' Gets the alignment.
      ''' </summary>
      Friend ReadOnly Property Alignment As ControlHorizontalAlignment = ControlHorizontalAlignment.Left
      ''' <summary>
      ''' Gets a boolean value indicating whether this <see cref="TableColumn" /> supports sorting or not.
      ''' </summary>
      Friend ReadOnly Property AllowSorting As Boolean = False
#End Region
    End Class
    ''' <summary>
    ''' Contains the data rows.
    ''' </summary>
    Friend Class TableDataRowContainer
      Inherits Container
#Region "Constructor"
      Friend Sub New()
        ' Fills the space left below the filter and header. The vertical scroll bar applies to the
        ' data rows only, so the header stays in place.
        MyBase.New(ComponentLength.FromPercentage(100), ComponentLength.FromPercentage(100), ControlStackDirection.Vertical, 0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top)

        '  Properties.
        MyBase.VerticalScrollingType = ControlScrollingType.Always
      End Sub
#End Region
#Region "Attributes"
      ''' <summary>
      ''' Gets a list of <see cref="TableRow" /> references.
      ''' </summary>
      Private _Rows As New ComponentCollection(Of TableRow)(MyBase.ChildComponents)
      ''' <summary>
      ''' Gets the <see cref="TableRow" />'s.
      ''' </summary>
      Friend ReadOnly Property Rows As ComponentCollection(Of TableRow)
        Get
          Return Me._Rows
        End Get
      End Property
#End Region
#Region "Methods"
      ''' <summary>
      ''' Gets the <see cref="Component" />'s that are contained by this <see cref="Control"/>.
      ''' </summary>
      Protected Overrides Function GetChildComponents() As IEnumerable(Of Component)
        ' Check if a sort order is set.
        Dim qTable As Table = Me.GetParent(Of Table)
        ' Requires this container to sit inside a Table; otherwise qTable is Nothing and the check
        ' below throws.
        Dim qIndex As Int32 = Int32.MinValue
        If qTable.SortOrder = Data.SortOrder.None Then
          Return MyBase.ChildComponents
        Else
          ' Cells(qIndex) must exist in every row, so each row needs a cell for the sorted column
          ' at the same index as in Columns.
          qIndex = qTable.GetColumnIndex(qTable.SortedColumn)
          Select Case qTable.SortOrder
            Case Data.SortOrder.Ascending
              ' Order By on Object keys compares through IComparable. Nothing sorts first, and
              ' values of unrelated types in one column, such as a String and an Int32, throw. The
              ' sort is stable, so rows with equal sort values keep the order they were added in.
              Return From qRow In Me.Rows Order By qRow.Cells(qIndex).SortValue
            Case Data.SortOrder.Descending
              Return From qRow In Me.Rows Order By qRow.Cells(qIndex).SortValue Descending
            Case Else
              Return MyBase.ChildComponents
          End Select
        End If
      End Function
#End Region
    End Class
    ''' <summary>
    ''' Represents a row in a <see cref="Table" />.
    ''' </summary>
    Friend Class TableRow
      Inherits Control
#Region "Constructor"
      Friend Sub New(pKey As String, pTag As Object, pIsClickable As Boolean)
        MyBase.New()

        Me._Key = pKey
        MyBase.Tag = pTag
        Me._IsClickable = pIsClickable
      End Sub
      Friend Sub New(pKey As String, pTag As Object)
        MyBase.New()

        Me._Key = pKey
        MyBase.Tag = pTag
        Me._IsClickable = False
      End Sub
      Friend Sub New(pEntity As Persistency.Entity, pIsClickable As Boolean)
        ' The entity's Id text becomes the row key used by GetRow and by the click and button
        ' events. The entity itself is kept as the tag.
        Me.New(pEntity.Id.ToString, pEntity, pIsClickable)
      End Sub
      Friend Sub New(pEntity As Persistency.Entity)
        Me.New(pEntity.Id.ToString, pEntity, False)
      End Sub
#End Region
#Region "Attributes"
      ''' <summary>
      ''' Gets the key of this <see cref="TableRow" />.
      ''' </summary>
      Friend ReadOnly Property Key As String = String.Empty
      ''' <summary>
      ''' Gets the <see cref="Table" />
      ''' </summary>
      Friend ReadOnly Property Table As Table
        Get
          Return MyBase.GetParent(Of Table)
        End Get
      End Property
      ''' <summary>
      ''' Gets the <see cref="TableCell" />'s that correspond with the <see cref="TableColumn" />'s.
      ''' </summary>
      Friend ReadOnly Property Cells As New ComponentCollection(Of TableCell)(MyBase.ChildComponents)
      ''' <summary>
      ''' Gets a boolean value indicating whether or not this <see cref="TableRow" /> is clickable.
      ''' </summary>
      Friend ReadOnly Property IsClickable As Boolean = False
#End Region
#Region "Methods"
      ''' <summary>
      ''' Gets the custom CSS class name.
      ''' </summary>
      Protected Overrides Function GetBoxCssClassName() As String
        ' The header row is recognised by reference to the table's own header row, not by its
        ' empty key.
        If Me Is Me.Table.HeaderRow Then
          Return "Base_Table_HeaderRow"
        ElseIf Me.IsClickable Then
          Return "Base_Table_DataRow_Clickable"
        Else
          Return "Base_Table_DataRow_Normal"
        End If
      End Function
      ''' <summary>
      ''' Gets the custom HTML attributes.
      ''' </summary>
      ''' <remarks>This method should be overridden to provide custom attributes.</remarks>
      Protected Overrides Function GetBoxCustomHtmlAttributes() As IEnumerable(Of HtmlAttribute)
        Dim qHtmlAttributes As New List(Of HtmlAttribute)
        Dim qContainsFilterableContent As Boolean = False
        Dim qFilterableString As New System.Text.StringBuilder

        ' Base.
        qHtmlAttributes.AddRange(MyBase.GetBoxCustomHtmlAttributes)

        If Me.IsClickable Then
          ' The click is sent as the table's RowClicked event, with the row key as the sender.
          qHtmlAttributes.Add(New HtmlAttribute("onclick", Page.CreateEventHandlingRequestCall(Me.Table, NameOf(RowClicked), Me.Key, String.Empty, True)))
        End If

        ' Only cells that report filterable content add to the filter string. Header, symbol and
        ' picture cells never do, so the header row gets no filter attributes.
        For Each qCell As TableCell In Me.Cells
          If qCell.ContainsFilterableContent Then
            qContainsFilterableContent = True
            ' Each cell's text is wrapped in "╕" on both sides. For example, cells "Mail" and
            ' "Deploy" give "╕Mail╕╕Deploy╕", so the filter text can be matched per cell.
            qFilterableString.Append("╕" & qCell.FilterableContent & "╕")
          End If
        Next

        ' A row without filterable cells gets neither attribute.
        If qContainsFilterableContent Then
          qHtmlAttributes.Add(New HtmlAttribute("data-table_canbefiltered", "true"))
          qHtmlAttributes.Add(New HtmlAttribute("data-table_filterstring", qFilterableString.ToString))
        End If

        Return qHtmlAttributes
      End Function
      ''' <summary>
      ''' Gets the box width of this <see cref="TableRow" />.
      ''' </summary>
      Friend Overrides Function GetBoxWidth() As ComponentLength
        Return ComponentLength.FromPercentage(100)
      End Function
      ''' <summary>
      ''' Gets the box height of this <see cref="TableRow" />.
      ''' </summary>
      Friend Overrides Function GetBoxHeight() As ComponentLength
        Return ComponentLength.FromAutomatic()
      End Function
      ''' <summary>
      ''' Gets the box stack direction.
      ''' </summary>
      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        Return ControlStackDirection.Horizontal
      End Function
      ''' <summary>
      ''' Gets the box stack spacing of this <see cref="TableRow" />.
      ''' </summary>
      Protected Overrides Function GetBoxStackSpacing() As Double
        Return 5
      End Function
      ''' <summary>
      ''' Gets the horizontal alignment of this <see cref="TableRow" />.
      ''' </summary>
      ''' <remarks>This method should be overridden to provide custom horizontal alignment for a <see cref="Control" /> implementation.</remarks>
      Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
        Return ControlHorizontalAlignment.Left
      End Function
      ''' <summary>
      ''' Gets the vertical alignment of this <see cref="TableRow" />.
      ''' </summary>
      ''' <remarks>This method should be overridden to provide custom vertical alignment for a <see cref="Control" /> implementation.</remarks>
      Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
        Return ControlVerticalAlignment.Top
      End Function
#End Region
    End Class
#Region "Cells"
    ''' <summary>
    ''' Represents a cell within a <see cref="TableRow" />.
    ''' </summary>
    Friend MustInherit Class TableCell
      Inherits Control
#Region "Constructor"
      Protected Sub New()
        MyBase.New()
      End Sub
#End Region
#Region "Attributes"
      Private m_SortValue As Object = Nothing
      Private _ContainsFilterableContent As Boolean = False
      Private _FilterableContent As String = String.Empty
      ''' <summary>
      ''' Gets the <see cref="Table" /> that contains this <see cref="TableCell" />.
      ''' </summary>
      Protected ReadOnly Property Table As Table
        Get
          Return MyBase.GetParent(Of Table)
        End Get
      End Property
      ''' <summary>
      ''' Gets the <see cref="TableRow" /> of this <see cref="TableCell" />.
      ''' </summary>
      Protected ReadOnly Property Row As TableRow
        Get
          Return MyBase.GetParent(Of TableRow)
        End Get
      End Property
      ''' <summary>
      ''' Gets or sets the sort value.
      ''' </summary>
      Friend Property SortValue As Object
        Get
          Return Me.m_SortValue
        End Get
        Set(value As Object)
          Me.m_SortValue = value
          ' The cell has no Table while its constructor runs, because it is not yet attached. The
          ' initial sort value therefore triggers no update.
          If Me.Table IsNot Nothing Then
            Me.Table.ForceUpdate()
          End If
        End Set
      End Property
      Friend Overridable ReadOnly Property ContainsFilterableContent As Boolean
        Get
          Return Me._ContainsFilterableContent
        End Get
      End Property
      Friend Overridable ReadOnly Property FilterableContent As String
        Get
          Return Me._FilterableContent
        End Get
      End Property
#End Region
#Region "Methods"
      ''' <summary>
      ''' Gets the custom CSS class name.
      ''' </summary>
      Protected Overrides Function GetBoxCssClassName() As String
        Return "Base_Table_Cell"
      End Function
      ''' <summary>
      ''' Gets the box width of this <see cref="TableCell" />.
      ''' </summary>
      Friend Overrides Function GetBoxWidth() As ComponentLength
        ' This throws when the cell's index in its row has no matching column, so a row must not
        ' hold more cells than Columns.
        Return Me.Table.Columns(Me.Row.Cells.IndexOf(Me)).Width
      End Function
      ''' <summary>
      ''' Gets the box height of this <see cref="TableCell" />.
      ''' </summary>
      Friend Overrides Function GetBoxHeight() As ComponentLength
        Return ComponentLength.FromAutomatic()
      End Function
      ''' <summary>
      ''' Gets the box stack direction.
      ''' </summary>
      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        Return ControlStackDirection.Horizontal
      End Function
      ''' <summary>
      ''' Gets the horizontal alignment of this <see cref="TableCell" />.
      ''' </summary>
      ''' <remarks>This method should be overridden to provide custom horizontal alignment for a <see cref="Control" /> implementation.</remarks>
      Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
        ' The same index rule as the width applies here.
        Return Me.Table.Columns(Me.Row.Cells.IndexOf(Me)).Alignment
      End Function
      ''' <summary>
      ''' Gets the vertical alignment of this <see cref="TableCell" />.
      ''' </summary>
      ''' <remarks>This method should be overridden to provide custom vertical alignment for a <see cref="Control" /> implementation.</remarks>
      Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
        Return ControlVerticalAlignment.Top
      End Function
#End Region
    End Class
    ''' <summary>
    ''' Represents a <see cref="TextLiteral" /> in a <see cref="Table" />.
    ''' </summary>
    Friend Class TableTextCell
      Inherits TableCell
#Region "Constructors"
      Friend Sub New(pText As String, pSortValue As Object, Optional pIncludeToolTip As Boolean = False)
        MyBase.New()
        ' The literal must be the first child, since TextLiteral reads ChildComponents.First.
        MyBase.ChildComponents.Add(New TextLiteral(pIncludeToolTip))
        Me.Text = pText
        MyBase.SortValue = pSortValue
      End Sub
      Friend Sub New(pText As String, Optional pIncludeToolTip As Boolean = False)
        ' The text is also the sort value, so this column sorts by string comparison.
        Me.New(pText, pText, pIncludeToolTip)
      End Sub
#End Region
#Region "Attributes"
      ''' <summary>
      ''' Gets the <see cref="TextLiteral" /> of this <see cref="TableCell" />.
      ''' </summary>
      Private ReadOnly Property TextLiteral As TextLiteral
        Get
          Return MyBase.ChildComponents.First.CastAs(Of TextLiteral)
        End Get
      End Property
      ''' <summary>
      ''' Gets or sets the text content of this <see cref="TableCell" />.
      ''' </summary>
      Friend Property Text As String
        Get
          Return Me.TextLiteral.Value
        End Get
        Set(value As String)
          Me.TextLiteral.Value = value
        End Set
      End Property
      ''' <summary>
      ''' Text cells always count as filterable, even when their text is empty.
      ''' </summary>
      Friend Overrides ReadOnly Property ContainsFilterableContent As Boolean = True
      Friend Overrides ReadOnly Property FilterableContent As String
        Get
          Return Me.Text
        End Get
      End Property
#End Region
    End Class
    ''' <summary>
    ''' Represents a <see cref="Symbol" /> in a <see cref="Table" />.
    ''' </summary>
    Friend Class TableSymbolCell
      Inherits TableCell

#Region "Constructors"
      Friend Sub New(pSymbol As Symbol)
        Me.New(pSymbol, Drawing.Color.Empty)
      End Sub
      Friend Sub New(pSymbol As Symbol, pColor As Color)
        MyBase.New()

        ' The symbol is wrapped in a container so the colour can be set as a CSS property on the
        ' container.
        MyBase.ChildComponents.Add(New Container(ComponentLength.FromAutomatic, ComponentLength.FromAutomatic, ControlStackDirection.Horizontal, 0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top))
        MyBase.ChildComponents.First.CastAs(Of Container).Components.Add(pSymbol)

        Me.Color = pColor
      End Sub
#End Region
#Region "Attributes"
      ''' <summary>
      ''' Gets or sets the <see cref="Symbol" /> of this <see cref="TableCell" />.
      ''' </summary>
      Friend Property Symbol As Symbol
        Get
          Return MyBase.ChildComponents.First.CastAs(Of Container).Components.First.CastAs(Of Symbol)
        End Get
        Set(value As Symbol)
          ' This replaces the symbol inside the container rather than adding a second one.
          MyBase.ChildComponents.First.CastAs(Of Container).Components(0) = value
        End Set
      End Property
      ''' <summary>
      ''' Sets the color of this <see cref="Symbol" />.
      ''' </summary>
      Friend WriteOnly Property Color As Color
        Set(value As Color)
          With MyBase.ChildComponents.First.CastAs(Of Container)
            ' Color.Empty removes the custom colour. Color equality compares more than ARGB, so a
            ' colour built as FromArgb(0, 0, 0, 0) is not equal to Color.Empty and is applied as a
            ' colour.
            If value = Drawing.Color.Empty Then
              .CustomCssStyleProperties.RemoveOf(Of CssStyleColorProperty)()
            Else
              .CustomCssStyleProperties.AddReplacement(Of CssStyleColorProperty)(CssStyleColorProperty.FromColor(value))
            End If
          End With
        End Set
      End Property
      Friend Overrides ReadOnly Property ContainsFilterableContent As Boolean = False
      Friend Overrides ReadOnly Property FilterableContent As String
        Get
          Return String.Empty
        End Get
      End Property
#End Region
    End Class
    ''' <summary>
    ''' Represents a <see cref="Picture" /> in a <see cref="Table" />.
    ''' </summary>
    Friend Class TablePictureCell
      Inherits TableCell

#Region "Constructors"
      Friend Sub New(pImage As Drawing.Image, pSortValue As Object)
        MyBase.New()

        MyBase.ChildComponents.Add(New Picture)

        Me.Image = pImage
        MyBase.SortValue = pSortValue
      End Sub
      Friend Sub New(pImage As Drawing.Image)
        ' Every picture given no sort value gets String.Empty, so such cells sort as equal and
        ' keep their row order.
        Me.New(pImage, String.Empty)
      End Sub

#End Region
#Region "Attributes"
      ''' <summary>
      ''' Gets the <see cref="Picture" /> of this <see cref="TableCell" />.
      ''' </summary>
      Private ReadOnly Property Picture As Picture
        Get
          Return MyBase.ChildComponents.First.CastAs(Of Picture)
        End Get
      End Property
      ''' <summary>
      ''' Gets or sets the <see cref="Drawing.Image" />.
      ''' </summary>
      Friend Property Image As Drawing.Image
        Get
          Return Me.Picture.Image
        End Get
        Set(value As Drawing.Image)
          Me.Picture.Image = value
        End Set
      End Property
#End Region
    End Class
    ''' <summary>
    ''' Represents a header cell in a <see cref="Table" />.
    ''' </summary>
    Friend Class TableHeaderCell
      Inherits TableCell

#Region "Constructor(s)"
      Friend Sub New(pColumn As TableColumn)
        MyBase.New()

        ' Child order is fixed. TextLiteral, TextButton, SortedAscendingSymbol and
        ' SortedDescendingSymbol read indices 0 to 3.
        MyBase.ChildComponents.AddItems(
          New TextLiteral(False),   ' 0
          New Button(String.Empty, String.Empty),     ' 1
          Symbol.SortedAscending, ' 2
          Symbol.SortedDescending ' 3
          )

        With Me.TextButton
          .CustomCssClassName = "Base_Table_HeaderRow_Button"
          ' Only sortable columns show the title as a button. Non-sortable columns show a plain
          ' literal, and their button stays hidden, so they do not start a sort.
          If pColumn.AllowSorting Then
            .Visible = True
            .Caption = pColumn.Title
            Me.TextLiteral.Visible = False
          Else
            Me.TextLiteral.Visible = True
            Me.TextLiteral.Value = pColumn.Title
            .Visible = False
          End If
        End With
        ' Both arrows start hidden. Table.Sort shows the one matching the current order.
        Me.SortedAscendingSymbol.Visible = False
        Me.SortedDescendingSymbol.Visible = False

        ' Fields.
        Me._Column = pColumn

        AddHandler Me.TextButton.Clicked, AddressOf TextButton_Clicked
      End Sub
#End Region
#Region "Attributes"
      Friend ReadOnly Property Column As TableColumn = Nothing
      Friend ReadOnly Property TextLiteral As TextLiteral
        Get
          Return MyBase.ChildComponents.First.CastAs(Of TextLiteral)
        End Get
      End Property
      Friend ReadOnly Property TextButton As Button
        Get
          Return MyBase.ChildComponents(1).CastAs(Of Button)
        End Get
      End Property
      Friend ReadOnly Property SortedAscendingSymbol As Symbol
        Get
          Return MyBase.ChildComponents(2).CastAs(Of Symbol)
        End Get
      End Property
      Friend ReadOnly Property SortedDescendingSymbol As Symbol
        Get
          Return MyBase.ChildComponents(3).CastAs(Of Symbol)
        End Get
      End Property
#End Region
#Region "Methods"
      Protected Overrides Function GetBoxStackSpacing() As Double
        Return 5
      End Function
#End Region
#Region "Event Handlers"
      Private Sub TextButton_Clicked(ByVal pSender As String)
        ' If the current sorted column is also the current column then change the sort direction.
        If Me.Table.SortedColumn Is Me.Column Then
          If Me.Table.SortOrder = Data.SortOrder.Ascending Then
            Me.Table.Sort(Me.Column, Data.SortOrder.Descending)

          Else
            Me.Table.Sort(Me.Column, Data.SortOrder.Ascending)
          End If
        Else
          Me.Table.Sort(Me.Column, Data.SortOrder.Ascending)
        End If
      End Sub
#End Region
    End Class
    ''' <summary>
    ''' Represents a <see cref="TableCell" /> with a title and a description within a <see cref="TableRow" />.
    ''' </summary>
    Friend Class TableTitleDescriptionCell
      Inherits TableCell
#Region "Attributes"
      ''' <summary>
      ''' Gets the <see cref="TextLiteral" /> containing the title text.
      ''' </summary>
      Private ReadOnly Property TitleLiteral As TextLiteral
        Get
          Return MyBase.ChildComponents.First.CastAs(Of TextLiteral)
        End Get
      End Property
      ''' <summary>
      ''' Gets the <see cref="TextLiteral" /> containing the description text.
      ''' </summary>
      Private ReadOnly Property DescriptionLiteral As TextLiteral
        Get
          ' The description is the last child and the title the first, as added in the
          ' constructor.
          Return MyBase.ChildComponents.Last.CastAs(Of TextLiteral)
        End Get
      End Property
      ''' <summary>
      ''' Gets or sets the title text of this <see cref="TableCell" />.
      ''' </summary>
      Friend Property Title As String
        Get
          Return Me.TitleLiteral.Value
        End Get
        Set(value As String)
          Me.TitleLiteral.Value = value
        End Set
      End Property
      ''' <summary>
      ''' Gets or sets the description text of this <see cref="TableCell" />.
      ''' </summary>
      Friend Property Description As String
        Get
          Return Me.DescriptionLiteral.Value
        End Get
        Set(value As String)
          Me.DescriptionLiteral.Value = value
        End Set
      End Property
      Friend Overrides ReadOnly Property ContainsFilterableContent As Boolean = True
      Friend Overrides ReadOnly Property FilterableContent As String
        Get
          ' Title and description are joined with "☼". For example, "Disk" and "Full" give
          ' "Disk☼Full", which the row then wraps as "╕Disk☼Full╕".
          Return Me.Title & "☼" & Me.Description
        End Get
      End Property
#End Region
#Region "Constructors"
      Friend Sub New(pTitle As String, pDescription As String)
        ' Base.
        MyBase.New()

        ' Components.
        MyBase.ChildComponents.AddItems(
          New TextLiteral(False),  ' 0 - Title Literal.
          New TextLiteral(False)   ' 1 - Description Literal.
          )

        ' Set after both literals exist, because the accessors read the first and last child.
        Me.TitleLiteral.Bold = True

        Me.DescriptionLiteral.WrapText = True
        Me.DescriptionLiteral.HorizontalAlignment = HorizontalTextAlignment.Justified

        ' Fields.
        Me.Title = pTitle
        Me.Description = pDescription
      End Sub
#End Region
#Region "Methods"
      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        Return ControlStackDirection.Vertical
      End Function
#End Region
    End Class
    ''' <summary>
    ''' Represents a <see cref="Button" /> in a <see cref="Table" />.
    ''' </summary>
    Friend Class TableButtonCell
      Inherits TableCell

      Friend Sub New(pKey As String, pSymbol As Symbol, pTooltip As String)
        MyBase.New()

        MyBase.ChildComponents.Add(New Button(pSymbol, pTooltip))

        ' This key is stored on the button. The event raised below sends the row key, not this
        ' key.
        Me.Key = pKey

        AddHandler Me.Button.Clicked, AddressOf Button_Clicked
      End Sub

      Private ReadOnly Property Button As Button
        Get
          Return MyBase.ChildComponents.First.CastAs(Of Button)
        End Get
      End Property
      Friend Property Key As String
        Get
          Return Me.Button.Key
        End Get
        Set(value As String)
          Me.Button.Key = value
        End Set
      End Property
      Friend ReadOnly Property Symbol As Symbol
        Get
          Return Me.Button.Symbol
        End Get
      End Property
      Friend Property Tooltip As String
        Get
          Return Me.Button.Tooltip
        End Get
        Set(value As String)
          Me.Button.Tooltip = value
        End Set
      End Property

      Private Sub Button_Clicked(pSender As String)
        ' The row key is passed as the event data, so the cell must sit in a TableRow inside a
        ' Table when clicked.
        Me.Table.RaiseCellButtonClickedEvent(pSender, Me.Row.Key)
      End Sub
    End Class
#End Region
#End Region
  End Class

End Namespace
