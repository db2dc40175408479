' Renders a tree of nodes in a box that stacks vertically and always scrolls, and raises
' tree-level events for clicks, selection, selectability checks and checkbox changes. Each
' TreeNode builds a header row above a container for its children, and its Nodes collection wraps
' that container, so GetAllNodes and GetAllChildNodes can flatten the hierarchy depth-first for
' lookups. A click on a selectable node reaches the server as the tree's NodeClicked event,
' carrying the node key. The tree handles that event itself by finding the node with GetNode and
' setting IsSelected. IsSelected clears every other selected node before marking itself and
' raising NodeSelected.
Imports QuabeTor.Server.Web

Namespace Ui
  Friend Class TreeView
    Inherits SizableControl

#Region "Events"
    Friend Event NodeClicked(pSender As String)
    Friend Event NodeSelected(pSender As String)
    ''' <summary>
    ''' Handlers decide through the ByRef flag, which starts False, so IsSelected refuses every
    ''' selection unless some handler sets the flag to True.
    ''' </summary>
    Friend Event NodeIsSelectable(pNode As TreeNode, ByRef pSelectable As Boolean)
    Friend Event NodeCheckedChanged(pNode As TreeNode)
#End Region

#Region "Properties"
    Friend ReadOnly Property Nodes As ComponentCollection(Of TreeNode)

    Private ReadOnly m_Nodes As New ComponentListProperty(Of TreeNode)(Me)

    ''' <summary>
    ''' Returns the first flagged node found in the flattened tree, or Nothing when none is flagged;
    ''' the IsSelected setter keeps the flag on a single node.
    ''' </summary>
    Friend Property SelectedNode As TreeNode
      Get
        For Each lNode In Me.GetAllNodes
          If lNode.IsSelected Then Return lNode
        Next

        Return Nothing
      End Get
      Set(value As TreeNode)
        ' This checks the node's IsSelectable property, and the IsSelected setter then also asks
        ' the NodeIsSelectable handlers, so both must allow it before the selection is made.
        If Not value.IsSelectable Then Throw New Exception("The treenode cannot be selected.")
        value.IsSelected = True
      End Set
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The tree subscribes to its own NodeClicked event so that client click requests become
    ''' selections, while outside listeners still receive NodeClicked as well.
    ''' </summary>
    Friend Sub New()
      MyBase.New
      ' Root nodes sit directly in this control's child components, so nodes added through Nodes
      ' are placed in the rendered box.
      _Nodes = New ComponentCollection(Of TreeNode)(Me.ChildComponents)

      'Events.
      AddHandler Me.NodeClicked, AddressOf TreeView_NodeClicked
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Builds a pre-order, depth-first list on every call: each root is followed by all its
    ''' descendants before the next root. For example, roots A (with children A1 and A2) and B give
    ''' A, A1, A2, B.
    ''' </summary>
    Friend Function GetAllNodes() As IEnumerable(Of TreeNode)

      Dim lReturnValue As New List(Of TreeNode)
      For Each lNode In Me.Nodes
        lReturnValue.Add(lNode)
        lReturnValue.AddRange(lNode.GetAllChildNodes)
      Next

      Return lReturnValue

    End Function

    ''' <summary>
    ''' Searches GetAllNodes in order, so with duplicate keys the first node in pre-order wins, and
    ''' an unknown key yields Nothing.
    ''' </summary>
    Friend Function GetNode(pKey As String) As TreeNode

      For Each lNode In Me.GetAllNodes
        If lNode.Key = pKey Then Return lNode
      Next

      Return Nothing

    End Function
#End Region

#Region "Protected methods"
    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function

    Protected Overrides Function GetBoxVerticalScrollingType() As ControlScrollingType
      Return ControlScrollingType.Always
    End Function
#End Region

#Region "Private methods"
    Private Sub RaiseNodeSelectedEvent(pSender As String)
      RaiseEvent NodeSelected(pSender)
    End Sub

    ''' <summary>
    ''' The flag stays False unless a handler sets it; when several handlers are attached, the last
    ''' assignment wins.
    ''' </summary>
    Private Function RaiseNodeIsSelectableEvent(pNode As TreeNode) As Boolean
      Dim lReturnValue As Boolean = False
      RaiseEvent NodeIsSelectable(pNode, lReturnValue)
      Return lReturnValue
    End Function

    Private Sub RaiseNodeCheckedChanged(pNode As TreeNode)
      RaiseEvent NodeCheckedChanged(pNode)
    End Sub
#End Region

#Region "Event handlers"
    ''' <summary>
    ''' pSender is the node key placed in the onclick request by GetBoxCustomHtmlAttributes.
    ''' </summary>
    Private Sub TreeView_NodeClicked(pSender As String)
      Me.GetNode(pSender).IsSelected = True
    End Sub
#End Region

    ''' <summary>
    ''' A single node: a header row with expand and collapse buttons, a placeholder, a checkbox, a
    ''' symbol and a caption, above a container that holds the child nodes.
    ''' </summary>
    Friend Class TreeNode
      Inherits Control

#Region "Properties"
      Friend Property CaptionBold As Boolean
        Get
          Return Me.CaptionLiteral.Bold
        End Get
        Set(value As Boolean)
          Me.CaptionLiteral.Bold = value
        End Set
      End Property

      ''' <summary>
      ''' The private accessors below find each part only by its position in ChildComponents. They
      ''' rely on the constructor's order: header first and child container last, and inside the
      ''' header indexes 0 to 5. Reordering the constructor breaks every accessor.
      ''' </summary>
      Private ReadOnly Property HeaderContainer As Container
        Get
          Return ChildComponents.First.CastAs(Of Container)()
        End Get
      End Property

      Private ReadOnly Property ExpandButton As Button
        Get
          Return Me.HeaderContainer.ChildComponents.First.CastAs(Of Button)
        End Get
      End Property

      Private ReadOnly Property CollapseButton As Button
        Get
          Return Me.HeaderContainer.ChildComponents(1).CastAs(Of Button)
        End Get
      End Property

      Private ReadOnly Property ExpandOrCollapseButtonPlaceholder As Block
        Get
          Return Me.HeaderContainer.ChildComponents(2).CastAs(Of Block)
        End Get
      End Property

      Private ReadOnly Property Checkbox As CheckboxInput
        Get
          Return Me.HeaderContainer.ChildComponents(3).CastAs(Of CheckboxInput)
        End Get
      End Property

      Private ReadOnly Property Symbol As Symbol
        Get
          Return Me.HeaderContainer.ChildComponents(4).CastAs(Of Symbol)()
        End Get
      End Property

      Private ReadOnly Property CaptionLiteral As TextLiteral
        Get
          Return Me.HeaderContainer.ChildComponents(5).CastAs(Of TextLiteral)()
        End Get
      End Property

      Private ReadOnly Property NodeContainer As Container
        Get
          Return ChildComponents.Last.CastAs(Of Container)()
        End Get
      End Property

      ''' <summary>
      ''' The key identifies the node for GetNode, and it is the argument sent with click requests
      ''' and NodeSelected events.
      ''' </summary>
      Friend ReadOnly Property Key As String = String.Empty

      Friend Property Caption As String
        Get
          Return Me.CaptionLiteral.Value
        End Get
        Set(value As String)
          Me.CaptionLiteral.Value = value
        End Set
      End Property

      Friend Property Checked As Boolean
        Get
          Return Me.Checkbox.Checked
        End Get
        Set
          Me.Checkbox.Checked = value
        End Set
      End Property

      Friend ReadOnly Property Nodes As ComponentCollection(Of TreeNode) = Nothing

      Friend Property IsSelected As Boolean
        Get
          Return Me.m_IsSelected.Value
        End Get
        Set(value As Boolean)
          Dim lSelectedNode As TreeNode = Nothing
          lSelectedNode = Me.GetParent(Of TreeView).SelectedNode
          ' Selecting the node that is already selected does nothing, so NodeSelected is not
          ' raised a second time.
          If value AndAlso Me Is lSelectedNode Then Exit Property
          ' A rejected request returns before anything changes, so the current selection stays as
          ' it was.
          If value AndAlso Not Me.GetParent(Of TreeView).RaiseNodeIsSelectableEvent(Me) Then Exit Property

          ' The other nodes are cleared before this flag is set, so only one node stays selected.
          ' Those recursive calls take the False path, which skips both checks and raises no
          ' event.
          If value Then
            'Deselect all nodes.
            For Each lNode In Me.GetParent(Of TreeView).GetAllNodes
              If lNode.IsSelected Then lNode.IsSelected = False
            Next
          End If

          ' Setting False only clears the flag; NodeSelected is raised only when a node becomes
          ' selected.
          Me.m_IsSelected.Value = value
          If value Then Me.GetParent(Of TreeView).RaiseNodeSelectedEvent(Me.Key)
        End Set
      End Property
      Private ReadOnly m_IsSelected As New ComponentScalarProperty(Of Boolean)(Me, False)

      ''' <summary>
      ''' Each change refreshes the visibility of the buttons and the child container through
      ''' UpdateUserInterface.
      ''' </summary>
      Friend Property IsExpanded As Boolean
        Get
          Return Me.m_IsExpanded.Value
        End Get
        Set(value As Boolean)
          Me.m_IsExpanded.Value = value
          Me.UpdateUserInterface()
        End Set
      End Property
      Private ReadOnly m_IsExpanded As New ComponentScalarProperty(Of Boolean)(Me, False)

      Friend Property IsSelectable As Boolean
        Get
          Return Me.m_IsSelectable.Value
        End Get
        Set(value As Boolean)
          Me.m_IsSelectable.Value = value
        End Set
      End Property
      Private ReadOnly m_IsSelectable As New ComponentScalarProperty(Of Boolean)(Me, False)

      Private ReadOnly m_HasCheckbox As New ComponentScalarProperty(Of Boolean)(Me, False)
#End Region

#Region "Constructors"
      Friend Sub New(pKey As String, pTag As Object, pSymbol As Symbol, pCaption As String, pCaptionBold As Boolean,
                     pIsSelectable As Boolean, pHasCheckbox As Boolean)
        MyBase.New

        ' Index 0 is the header row (horizontal, 5 spacing, centred vertically) and index 1 is the
        ' child container (vertical, no spacing). Both are later found by position.
        Me.ChildComponents.AddItems(New Component() {New Container(ComponentLength.FromPercentage(100), ComponentLength.FromAutomatic, ControlStackDirection.Horizontal, 5, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Center),
                                    New Container(ComponentLength.FromPercentage(100), ComponentLength.FromAutomatic, ControlStackDirection.Vertical, 0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top)})
        With Me.HeaderContainer
          ' This order fixes the header indexes the accessors use. The placeholder is 14 pixels
          ' wide, the 11-pixel button width plus the 3-pixel right margin set below, so a leaf
          ' node's symbol lines up with those of nodes that show a button.
          .ChildComponents.AddItems(New Component() {New Button(Symbol.Expand, String.Empty),
                                                     New Button(Symbol.Collapse, String.Empty),
                                                     New Block(ComponentLength.FromAbsolute(14), ComponentLength.FromAbsolute(1)),
                                                     New CheckboxInput(),
                                                     pSymbol,
                                                     New TextLiteral(pCaption)})
          With .CustomCssStyleProperties
            .Add(CssStylePaddingTopProperty.FromPixels(3))
            .Add(CssStylePaddingBottomProperty.FromPixels(3))
          End With
        End With
        With Me.ExpandButton
          .Width = ComponentLength.FromAbsolute(11)
          .HorizontalAlignment = ControlHorizontalAlignment.Center
          .CustomCssStyleProperties.Add(CssStyleMarginRightProperty.FromPixels(3))
        End With
        With Me.CollapseButton
          .Width = ComponentLength.FromAbsolute(11)
          .HorizontalAlignment = ControlHorizontalAlignment.Center
          .CustomCssStyleProperties.Add(CssStyleMarginRightProperty.FromPixels(3))
        End With
        Me.Symbol.Width = CssStyleWidthProperty.FromPixels(20)
        Me.Checkbox.Visible = pHasCheckbox
        ' Children are stored in the lower container, so they render below the header and are
        ' hidden together when the node is collapsed.
        Me._Nodes = New ComponentCollection(Of TreeNode)(Me.NodeContainer.ChildComponents)

        Me.Key = pKey
        Me.Tag = pTag
        Me.CaptionBold = pCaptionBold
        Me.IsSelectable = pIsSelectable

        'Events.
        AddHandler Me.ExpandButton.Clicked, AddressOf ExpandButton_Clicked
        AddHandler Me.CollapseButton.Clicked, AddressOf CollapseButton_Clicked
        AddHandler Me.Checkbox.CheckedChanged, AddressOf Checkbox_CheckedChanged
        ' Adding or removing children refreshes the header; for example, a first child added to a
        ' collapsed node replaces the placeholder with the expand button.
        AddHandler Me.Nodes.ContentChanged, AddressOf Nodes_ContentChanged

        ' Sets the starting state: a new node has no children, so only the placeholder shows.
        Me.UpdateUserInterface()

      End Sub
#End Region

#Region "Protected methods"
      Protected Overrides Function GetBoxCssClassName() As String
        ' There are three style states: selectable and selected, selectable only, and not
        ' selectable; a non-selectable node never gets the selected style.
        If Me.IsSelectable Then
          If Me.IsSelected Then
            Return "Base_TreeView_TreeNode_Selected"
          Else
            Return "Base_TreeView_TreeNode_Selectable"
          End If
        Else
          Return "Base_TreeView_TreeNode_Normal"
        End If
      End Function

      Protected Overrides Function GetBoxCustomHtmlAttributes() As IEnumerable(Of HtmlAttribute)

        Dim lReturnValue As New List(Of HtmlAttribute)()

        lReturnValue.AddRange(MyBase.GetBoxCustomHtmlAttributes)

        ' Only selectable nodes send a click to the server; the request raises the tree's
        ' NodeClicked event with this node's key.
        If Me.IsSelectable Then
          lReturnValue.Add(New HtmlAttribute("onclick", Page.CreateEventHandlingRequestCall(Me.GetParent(Of TreeView), NameOf(TreeView.NodeClicked), Me.Key, String.Empty, True)))
        End If

        Return lReturnValue

      End Function

      Friend Overrides Function GetBoxWidth() As ComponentLength
        Return ComponentLength.FromPercentage(100)
      End Function

      Friend Overrides Function GetBoxHeight() As ComponentLength
        Return ComponentLength.FromAutomatic
      End Function

      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        Return ControlStackDirection.Vertical
      End Function

      Protected Overrides Function GetBoxCustomCssStyleProperties() As Web.CssStylePropertyCollection

        ' Nested nodes get 25 pixels of left padding, and since each one sits inside its parent's
        ' padded box, the indent adds up per level. For example, a grandchild of a root node
        ' starts 50 pixels in.
        Dim lHasParentNodes As Boolean = Me.GetParents(Of TreeNode).Count <> 0
        Dim lReturnValue As New CssStylePropertyCollection(MyBase.GetBoxCustomCssStyleProperties)
        If lHasParentNodes Then
          lReturnValue.Add(CssStylePaddingLeftProperty.FromPixels(25))
        End If

        Return lReturnValue

      End Function
#End Region

#Region "Friend methods"
      Friend Function GetAllChildNodes() As IEnumerable(Of TreeNode)

        Dim lReturnValue As New List(Of TreeNode)
        For Each lNode In Me.Nodes
          lReturnValue.Add(lNode)
          lReturnValue.AddRange(lNode.GetAllChildNodes)
        Next

        Return lReturnValue

      End Function
#End Region

#Region "Private methods"
      ''' <summary>
      ''' There are three states. With children and expanded, the child container and collapse
      ''' button show. With children and collapsed, the container is hidden and the expand button
      ''' shows. With no children, only the placeholder shows, so the header keeps its width. In
      ''' that last case the child container's visibility is left as it was.
      ''' </summary>
      Private Sub UpdateUserInterface()

        If Me.Nodes.Count > 0 Then
          If Me.IsExpanded Then
            Me.NodeContainer.Visible = True
            Me.ExpandButton.Visible = False
            Me.CollapseButton.Visible = True
            Me.ExpandOrCollapseButtonPlaceholder.Visible = False
          Else
            Me.NodeContainer.Visible = False
            Me.ExpandButton.Visible = True
            Me.CollapseButton.Visible = False
            Me.ExpandOrCollapseButtonPlaceholder.Visible = False
          End If
        Else
          Me.ExpandButton.Visible = False
          Me.CollapseButton.Visible = False
          Me.ExpandOrCollapseButtonPlaceholder.Visible = True
        End If

      End Sub
#End Region

#Region "Friend methods"
      ''' <summary>
      ''' Expands every TreeNode ancestor but not this node, so the node becomes visible without
      ''' showing its own children.
      ''' </summary>
      Friend Sub EnsureExpandedTo()

        For Each lNode In Me.GetParents(Of TreeNode)
          lNode.IsExpanded = True
        Next

      End Sub
#End Region

#Region "Private methods"
      Private Sub ExpandButton_Clicked(pSender As String)
        Me.IsExpanded = True
      End Sub

      Private Sub CollapseButton_Clicked(pSender As String)
        Me.IsExpanded = False
      End Sub

      ''' <summary>
      ''' Passes the checkbox change up as the tree's NodeCheckedChanged event, so listeners
      ''' subscribe once on the tree rather than on each node.
      ''' </summary>
      Private Sub Checkbox_CheckedChanged()
        Me.GetParent(Of TreeView).RaiseNodeCheckedChanged(Me)
      End Sub

      Private Sub Nodes_ContentChanged()
        Me.UpdateUserInterface()
      End Sub
#End Region

    End Class

  End Class
End Namespace
