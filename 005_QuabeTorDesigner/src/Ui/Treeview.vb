' Hosts a tree of TreeNode objects drawn on the ContentCvs canvas and turns mouse and drag input
' on that canvas into expand, select and drag-and-drop events for its owner. Paint calls Render,
' which lets each top-level node draw itself and report its size, then grows the canvas to fit.
' Hit tests read the toggle and selection rectangles cached on each node. A drag starts on
' MouseDown over the selected node, and the dragged node is kept until DragDrop or DragLeave
' clears it. TreeViewUpdateContext holds back painting during batched changes.
Namespace Ui
Friend Partial Class TreeView
   Inherits BaseControl
   Implements ITreeNodeContainer

#Region "Construction"
   Public Sub New()
      MyBase.New()

    'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
    InitializeComponent()

      'Add any initialization after the InitializeComponent() call.

   End Sub

#End Region

#Region "Events"
   Friend Event SelectedNodeChanged()
   Friend Event NodeRightClicked(ByVal pNode As TreeNode, ByVal pClickLocation As Point)
   Friend Event NodeDoubleClicked(ByVal pNode As TreeNode)
   Friend Event NodeAllowDrag(ByVal pNode As TreeNode, ByRef pAllow As Boolean)
   Friend Event NodeAllowDrop(ByVal pDraggedNode As TreeNode, ByVal pDroppedNode As TreeNode, ByRef pAllow As Boolean)
   Friend Event NodeDragged(ByVal pNode As TreeNode)
   Friend Event NodeDropped(ByVal pDraggedNode As TreeNode, ByVal pDroppedNode As TreeNode)

#End Region

#Region "Properties"
   Private m_SelectedNode As TreeNode = Nothing
   Private ReadOnly Property ParentContainer() As ITreeNodeContainer Implements ITreeNodeContainer.ParentContainer
      Get
         Return _ParentContainer
      End Get
   End Property
   ''' <summary>
   ''' Never assigned here, so the tree reports no parent and is the top of the container chain.
   ''' </summary>
   Private _ParentContainer As ITreeNodeContainer = Nothing
   Friend ReadOnly Property Nodes() As TreeNodeCollection Implements ITreeNodeContainer.Nodes
      Get
         Return _Nodes
      End Get
   End Property
   ''' <summary>
   ''' Assigning the node that is already selected does nothing. Any other value, including Nothing,
   ''' repaints and then raises SelectedNodeChanged.
   ''' </summary>
   Friend Property SelectedNode() As TreeNode
      Get
         Return m_SelectedNode
      End Get
      Set(ByVal value As TreeNode)
         If value IsNot m_SelectedNode Then
            m_SelectedNode = value
            NotifyContentChanged()

            RaiseEvent SelectedNodeChanged()
         End If

      End Set
   End Property
   Private _Nodes As New TreeNodeCollection(Me)
   ''' <summary>
   ''' Set by TreeViewUpdateContext; while True, Render only records in RenderingRegistered that a
   ''' paint was skipped.
   ''' </summary>
   Private Property SuppressRendering() As Boolean = False
   Private Property RenderingRegistered() As Boolean = False
   Private Property AwaitingDragAndDropOperation() As Boolean = False
   Private Property CurrentInternallyDraggedNode() As TreeNode = Nothing
   Private ReadOnly Property HasInternalDragAndDropOperation() As Boolean
      Get
         If (CurrentInternallyDraggedNode Is Nothing = True) Then Return False

         Return True

      End Get
   End Property
   ''' <summary>
   ''' Throttles auto-scrolling during a drag; it only changes when a scroll step is taken.
   ''' </summary>
   Private Property LastDragScrollOperation() As DateTime = DateTime.Now

#End Region

#Region "Methods"
   Private Sub Render(ByVal pDevice As Graphics)
      Dim xMaxWidth As Integer = Integer.MinValue
      Dim xMaxHeight As Integer = Integer.MinValue
      Dim xNodeHeight As Integer = Integer.MinValue
      Dim xFont As Font = Nothing
      Dim xItemSize As Single = Single.MinValue
      Dim xCanvasWidth As Integer = Integer.MinValue
      Dim xCanvasHeight As Integer = Integer.MinValue
      ' The AutoScrollPosition getter returns negative offsets, but the setter expects positive
      ' ones, so absolute values are kept for restoring after a resize.
      Dim xCurrentAutoScrollPosition As New Point(Math.Abs(Me.AutoScrollPosition.X), Math.Abs(Me.AutoScrollPosition.Y))
      If (Me.DesignMode = True) Then
         Exit Sub

      End If

      If (SuppressRendering = True) Then
         RenderingRegistered = True

         Exit Sub

      End If

      xFont = FontManager.GetNormalUiFont(9.75F, FontStyle.Regular)
      ' Row height and first-row offset scale with the font: a font 16 px high gives 19.2 and 6.4
      ' before DPI scaling, and CInt rounds the offset to 6.
      xItemSize = Me.DpiContext.Scale(xFont.Height * 1.2F)
      Dim xOffset As Single = Me.DpiContext.Scale(xFont.Height * 0.4F)
      xMaxHeight = 0
      xNodeHeight = CInt(xOffset)
      For Each xNode As TreeNode In Nodes
         ' The returned Y replaces the running height, so after the loop it holds where the last
         ' node ended. The returned X is kept only if it is the widest so far.
         Dim xSize As Point = xNode.Render(pDevice, xFont, xNodeHeight, xMaxHeight, xItemSize)

         If (xSize.X > xMaxWidth) Then xMaxWidth = xSize.X
         xMaxHeight = xSize.Y
      Next

      ' The canvas is never smaller than the client area, so clicks below the last node still land
      ' on it.
      xCanvasWidth = Math.Max(MyBase.ClientRectangle.Width, xMaxWidth)
      xCanvasHeight = Math.Max(MyBase.ClientRectangle.Height, xMaxHeight)

      ' Resizing the canvas can move the scroll position, so the saved position is put back, but
      ' only when the size actually changed.
      If (ContentCvs.Width <> xCanvasWidth OrElse ContentCvs.Height <> xCanvasHeight) Then
         ContentCvs.Size = New Size(xCanvasWidth, xCanvasHeight)
         Me.AutoScrollPosition = xCurrentAutoScrollPosition

      End If

   End Sub

   ''' <summary>
   ''' Meant for a Using block. Painting is held back until the returned context is disposed.
   ''' </summary>
   Friend Function CreateUpdateContext() As TreeViewUpdateContext
      Return New TreeViewUpdateContext(Me)

   End Function

   ''' <summary>
   ''' Expects canvas coordinates and returns the first match in display order, or Nothing over
   ''' empty space.
   ''' </summary>
   Private Function GetNodeAt(ByVal pLocation As Point) As TreeNode
      For Each xNode As TreeNode In Me.GetAllVisibleNodes
         If (xNode.CachedSelectionRectangle.Contains(pLocation) = True) Then Return xNode

      Next

      Return Nothing

   End Function

   ''' <summary>
   ''' Compares tags by reference, not by Equals, and returns the first match in depth-first order.
   ''' </summary>
   Friend Function GetNodeByTag(pTag As Object) As TreeNode
      For Each xNode As TreeNode In Me.GetAllNodes
         If (xNode.Tag Is pTag) Then Return xNode

      Next

      Return Nothing

   End Function

   Friend Function GetAllNodes() As IEnumerable(Of TreeNode)
      Dim xNodes As New List(Of TreeNode)

      Me.CollectNodes(Me, xNodes, False)

      Return xNodes

   End Function

   Friend Function GetAllVisibleNodes() As IEnumerable(Of TreeNode)
      Dim xNodes As New List(Of TreeNode)

      Me.CollectNodes(Me, xNodes, True)

      Return xNodes

   End Function

   ''' <summary>
   ''' Walks depth-first, adding each parent before its children. In visible mode a hidden node
   ''' drops its whole subtree, and a collapsed node is added without its children.
   ''' </summary>
   Private Sub CollectNodes(ByVal pContainer As ITreeNodeContainer, ByVal pNodes As List(Of TreeNode), ByVal pVisible As Boolean)
      For Each xNode As TreeNode In pContainer.Nodes
         If (pVisible = True AndAlso xNode.Visible = False) Then Continue For

         pNodes.Add(xNode)

         If (pVisible = True AndAlso xNode.Expanded = False) Then Continue For

         CollectNodes(xNode, pNodes, pVisible)

      Next
   End Sub

   ''' <summary>
   ''' Scans every node, so top-level nodes and nodes not in this tree both give Nothing.
   ''' </summary>
   Friend Function GetParentNode(pNode As TreeNode) As TreeNode
      For Each xNode As TreeNode In Me.GetAllNodes
         If (xNode.Nodes.Contains(pNode) = True) Then Return xNode

      Next

      Return Nothing

   End Function

   Private Sub NotifyContentChanged() Implements ITreeNodeContainer.NotifyContentChanged
      Refresh()

   End Sub

   ''' <summary>
   ''' Returning the current display location keeps the scroll position when the canvas gets focus,
   ''' instead of letting the container scroll to show the canvas.
   ''' </summary>
   Protected Overrides Function ScrollToControl(activeControl As Control) As Point
      Return Me.DisplayRectangle.Location

   End Function

   ''' <summary>
   ''' Adds the zero-or-negative scroll offset, so canvas point (10, 300) with the view scrolled
   ''' down 100 becomes (10, 200).
   ''' </summary>
   Private Function GetScrollCorrectedLocation(ByVal pLocation As Point) As Point
      Return New Point(pLocation.X + Me.AutoScrollPosition.X, pLocation.Y + Me.AutoScrollPosition.Y)

   End Function

   ''' <summary>
   ''' Flips only the first visible node whose toggle box is hit. True tells callers the click was
   ''' used up.
   ''' </summary>
   Private Function TestAndExecuteToggle(ByVal pLocation As Point) As Boolean
      For Each xNode As TreeNode In Me.GetAllVisibleNodes
         If (xNode.CachedToggleRectangle.Contains(pLocation) = True) Then
            xNode.Expanded = Not xNode.Expanded
            Return True

         End If
      Next

      Return False

   End Function

   ''' <summary>
   ''' Marks the first hit node as Selected and leaves the current selection alone when empty space
   ''' is clicked.
   ''' </summary>
   Private Function TestAndExecuteSelection(ByVal pLocation As Point) As Boolean
      For Each xNode As TreeNode In Me.GetAllVisibleNodes
         If (xNode.CachedSelectionRectangle.Contains(pLocation)) Then
            xNode.Selected = True
            Return True

         End If
      Next

      Return False

   End Function

   ''' <summary>
   ''' Expands every ancestor by walking up through parents. pNode itself keeps its expanded state.
   ''' </summary>
   Friend Sub ExpandToNode(ByVal pNode As TreeNode)
      For Each xNode As TreeNode In Me.GetAllNodes
         If (xNode.Nodes.Contains(pNode) = True) Then
            xNode.Expanded = True
            ExpandToNode(xNode)

         End If
      Next
   End Sub

   Private Sub StartInternalDragAndDropOperation(ByVal pTreeNode As TreeNode)
      CurrentInternallyDraggedNode = pTreeNode
      ' The canvas accepts drops only during a drag started here.
      ContentCvs.AllowDrop = True

   End Sub

   Private Sub StopInternalDragAndDropOperation()
      Me.CurrentInternallyDraggedNode = Nothing
      Me.AwaitingDragAndDropOperation = False
      ContentCvs.AllowDrop = False

   End Sub

#End Region

#Region "Event-Handling"
   Private Sub ContentCvs_Paint(sender As Object, e As PaintEventArgs) Handles ContentCvs.Paint
      Me.Render(e.Graphics)

   End Sub

   Private Sub ContentCvs_MouseClick(sender As Object, e As MouseEventArgs) Handles ContentCvs.MouseClick
      ' A hit on a toggle box is handled first and ends the click for every button.
      If (Me.TestAndExecuteToggle(e.Location) = True) Then Exit Sub

      If (e.Button <> MouseButtons.Right) Then Exit Sub

      For Each xNode As TreeNode In Me.GetAllVisibleNodes
         If (xNode.CachedSelectionRectangle.Contains(e.Location) = True) Then
            ' The point is moved by the scroll offset, so owners get a position relative to the
            ' visible area.
            RaiseEvent NodeRightClicked(xNode, Me.GetScrollCorrectedLocation(e.Location))

            Exit Sub

         End If
      Next
   End Sub

   Private Sub ContentCvs_MouseDown(sender As Object, e As MouseEventArgs) Handles ContentCvs.MouseDown
      Dim xAllow As Boolean = False
      ' Selection happens for every button before the drag checks, so a right press also selects.
      Me.TestAndExecuteSelection(e.Location)

      If (e.Button <> MouseButtons.Left) Then Exit Sub

      ' A drag starts only when the press lands on the node that is now selected, not over empty
      ' space.
      If (SelectedNode Is Nothing OrElse Me.GetNodeAt(e.Location) IsNot SelectedNode) Then Exit Sub

      ' Handlers opt in through the ByRef flag, which starts as False, so with no handler nothing
      ' can be dragged.
      RaiseEvent NodeAllowDrag(Me.SelectedNode, xAllow)
      If (xAllow = False) Then Exit Sub

      StartInternalDragAndDropOperation(SelectedNode)
      RaiseEvent NodeDragged(Me.SelectedNode)

   End Sub

   Private Sub ContentCvs_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ContentCvs.MouseDoubleClick
      If (Me.TestAndExecuteToggle(e.Location) = True) Then Exit Sub

      Me.TestAndExecuteSelection(e.Location)

      If (SelectedNode Is Nothing = True) Then Exit Sub

      ' A double-click on a node with children toggles it, and the event is raised either way.
      If (SelectedNode.Nodes.Count > 0) Then SelectedNode.Expanded = Not SelectedNode.Expanded
      RaiseEvent NodeDoubleClicked(SelectedNode)

   End Sub

   Private Sub ContentCvs_DragOver(sender As Object, e As DragEventArgs) Handles ContentCvs.DragOver
      Dim xAllowDragAndDrop As Boolean = True
      Dim xNode As TreeNode = Nothing
      Dim xAllowDrop As Boolean = False
      Dim xLocation As Point = Point.Empty
      Dim xScrollLocation As Point = Point.Empty
      Dim xMaxScrollHeight As Integer = Integer.MinValue
      Dim xTopScrollOffset As Integer = Integer.MinValue

      ' DragEventArgs gives screen coordinates, and node rectangles are in canvas coordinates.
      xLocation = ContentCvs.PointToClient(New Point(e.X, e.Y))
      ' Subtracting the scroll offset gives the pointer's position in the viewport. For example,
      ' with the view scrolled 120 px, canvas y 130 becomes 10.
      xScrollLocation = New Point(xLocation.X, xLocation.Y - Math.Abs(Me.AutoScrollPosition.Y))
      xMaxScrollHeight = 15

      If (Me.HasInternalDragAndDropOperation = True) Then
         If (DateTime.Now.Subtract(LastDragScrollOperation).TotalMilliseconds >= 50) Then
            ' Within 15 px of the top, the view scrolls up 5 px and stops at 0. In the example
            ' above, the offset goes from 120 to 115.
            If (Me.AutoScrollPosition.Y <> 0 AndAlso xScrollLocation.Y <= xMaxScrollHeight) Then
               xTopScrollOffset = Math.Abs(Me.AutoScrollPosition.Y) - 5
               If (xTopScrollOffset < 0) Then xTopScrollOffset = 0

               Me.AutoScrollPosition = New Point(Me.AutoScrollPosition.X, xTopScrollOffset)
               Me.LastDragScrollOperation = DateTime.Now

            End If

            ' The bottom band grows by the horizontal scrollbar height when that bar shows, so the
            ' band stays above the bar.
            If (Me.HorizontalScroll.Visible = True) Then xMaxScrollHeight += SystemInformation.HorizontalScrollBarHeight
            If (xScrollLocation.Y >= Me.Height - xMaxScrollHeight) Then
               xTopScrollOffset = Math.Abs(Me.AutoScrollPosition.Y) + 5
               Me.AutoScrollPosition = New Point(Me.AutoScrollPosition.X, xTopScrollOffset)
               Me.LastDragScrollOperation = DateTime.Now

            End If
         End If
      End If

      xNode = Me.GetNodeAt(xLocation)

      ' Drops are refused over empty space and for drags that did not start here, even after a
      ' DragLeave cleared the dragged node.
      If (xNode Is Nothing OrElse Me.CurrentInternallyDraggedNode Is Nothing) Then
         xAllowDrop = False

      Else
         RaiseEvent NodeAllowDrop(Me.CurrentInternallyDraggedNode, xNode, xAllowDrop)

      End If

      If (xAllowDrop = False) Then
         e.Effect = DragDropEffects.None

      ElseIf (xAllowDrop = xAllowDragAndDrop) Then
         ' NodeDragged offers its drags as Copy, for the template editors and this tree alike.
         e.Effect = DragDropEffects.Copy
         ' The target node is selected while hovering, which shows the user where the drop will
         ' land.
         Me.SelectedNode = xNode

      End If
   End Sub

   Private Sub ContentCvs_DragDrop(sender As Object, e As DragEventArgs) Handles ContentCvs.DragDrop
      Dim xNode As TreeNode = Nothing

      xNode = Me.GetNodeAt(ContentCvs.PointToClient(New Point(e.X, e.Y)))
      ' A drop on empty space raises nothing, but the drag state is still cleared below.
      If (xNode IsNot Nothing) Then RaiseEvent NodeDropped(Me.CurrentInternallyDraggedNode, xNode)

      Me.StopInternalDragAndDropOperation()

   End Sub

   Private Sub ContentCvs_DragLeave(sender As Object, e As System.EventArgs) Handles ContentCvs.DragLeave
      ' Clearing the dragged node here means that coming back onto the canvas in the same drag
      ' refuses drops.
      Me.StopInternalDragAndDropOperation()

   End Sub
#End Region

#Region "Helper-Class"

   Friend Class TreeViewUpdateContext
      Implements IDisposable

#Region "Construction"
      Friend Sub New(ByVal pTreeView As TreeView)
         MyBase.New()

         _TreeView = pTreeView
         ' The suppression is one shared flag, not a count, so the first context disposed turns
         ' painting back on.
         Me.TreeView.SuppressRendering = True

      End Sub

      Protected Overridable Sub Dispose(ByVal pDisposing As Boolean)
         If (Me.IsDisposed = False) Then
            If (pDisposing = True) Then
               Me.TreeView.SuppressRendering = False

               ' Repaints once only when a paint was skipped while the context was open.
               If (Me.TreeView.RenderingRegistered = True) Then Me.TreeView.Refresh()


            End If

            ' Later Dispose calls find IsDisposed set and do nothing.
            Me.IsDisposed = True

         End If
      End Sub

      Public Sub Dispose() Implements IDisposable.Dispose
         Dispose(True)

         GC.SuppressFinalize(Me)

      End Sub

#End Region

#Region "Properties"
      Private ReadOnly Property TreeView As TreeView = Nothing
      Private Property IsDisposed As Boolean = False

#End Region

   End Class

#End Region

End Class

End Namespace
