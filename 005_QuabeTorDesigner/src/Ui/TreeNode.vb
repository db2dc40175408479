' Represents one node of a drawn tree: it holds the text, image, expansion and visibility, and
' passes every content change up through its parent containers. Render lays out the toggle glyph,
' image and text of this node at DPI-scaled positions. It then renders the expanded children one
' row below the other and caches the toggle hit area and selection rectangle it computed.
' Selection is not stored on the node but read from and written to the TreeView found by walking
' up the parent chain. Render relies on the node sitting somewhere below a TreeView, because its
' DPI scaling comes from there.
Imports QuabeTor.Designer.Rendering.GdiPlus
Imports QuabeTor.Interop

Namespace Ui
    Friend Class TreeNode
        Implements ITreeNodeContainer

        ''' <summary>
        ''' Stays Nothing until SetParentContainer is called, and links the node into the chain that
        ''' GetTreeView and NotifyContentChanged walk upward.
        ''' </summary>
        Private m_ParentContainer As ITreeNodeContainer = Nothing
        Private m_Text As String = String.Empty
        Private m_Image As Image = Nothing
        Private m_Tag As Object = Nothing
        Private m_Expanded As Boolean = False
        Private m_Visible As Boolean = True
        ''' <summary>
        ''' Hold the values from the last Render that reached this node; hidden nodes and children
        ''' of collapsed nodes keep their older values.
        ''' </summary>
        Private m_CachedToggleRectangle As Rectangle = Rectangle.Empty
        Private m_CachedSelectionRectangle As Rectangle = Rectangle.Empty

        Private ReadOnly Property ParentContainer As ITreeNodeContainer Implements ITreeNodeContainer.ParentContainer
            Get
                Return m_ParentContainer
            End Get
        End Property

        Friend Property Text As String
            Get
                Return m_Text
            End Get
            Set (value As String)
                ' Only a real change notifies, so assigning the same text again does not raise a
                ' content change.
                If m_Text <> value Then
                    m_Text = value

                    NotifyContentChanged()
                End If
            End Set
        End Property

        Friend Property Image As Image
            Get
                Return m_Image
            End Get
            Set (value As Image)
                ' Unlike Text, every assignment notifies, even when the same image is set again.
                m_Image = value

                NotifyContentChanged()
            End Set
        End Property

        Friend Property Tag As Object = Nothing

        Friend ReadOnly Property Nodes As TreeNodeCollection = New TreeNodeCollection(Me) Implements ITreeNodeContainer.Nodes

        Friend Property Expanded As Boolean
            Get
                Return m_Expanded
            End Get
            Set (value As Boolean)
                If value <> m_Expanded Then
                    m_Expanded = value

                    NotifyContentChanged()
                End If
            End Set
        End Property

        Friend Property Selected As Boolean
            Get
                ' A node with no TreeView above it always reports False, and setting Selected on
                ' it does nothing.
                Dim treeView As TreeView = GetTreeView()
                If treeView Is Nothing Then
                    Return False
                Else
                    Return treeView.SelectedNode Is Me
                End If
            End Get
            Set (value As Boolean)
                Dim treeView As TreeView = GetTreeView()
                If treeView Is Nothing = False Then
                    ' SelectedNode is written only when the value changes something. Selecting an
                    ' unselected node sets it to Me, and deselecting the selected node sets it to
                    ' Nothing. Deselecting a node that is not selected leaves another node's
                    ' selection untouched.
                    If treeView.SelectedNode IsNot Me OrElse value = False Then
                        If treeView.SelectedNode Is Me OrElse value Then
                            treeView.SelectedNode = If(value, Me, Nothing)
                        End If
                    End If
                End If
            End Set
        End Property

        Friend Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set (value As Boolean)
                If Visible <> value Then
                    m_Visible = value

                    NotifyContentChanged()
                End If
            End Set
        End Property

        Friend Property CachedToggleRectangle As Rectangle
            Get
                Return m_CachedToggleRectangle
            End Get
            Private Set(value As Rectangle)
                m_CachedToggleRectangle = value
            End Set
        End Property

        Friend Property CachedSelectionRectangle As Rectangle
            Get
                Return m_CachedSelectionRectangle
            End Get
            Private Set(value As Rectangle)
                m_CachedSelectionRectangle = value
            End Set
        End Property

        Private ReadOnly Property DpiContext As DpiContext
            Get
                ' The tree view is looked up afresh on each access rather than cached.
                Return GetTreeView.DpiContext()
            End Get
        End Property

        ''' <summary>
        ''' Returns X as the farthest right edge of this node's selection rectangle or any rendered
        ''' descendant, and Y as the top of the next free row.
        ''' </summary>
        Friend Function Render(pDevice As Graphics, pFont As Font, pX As Single, pY As Single, pNodeHeight As Single) As Point
            ' Coordinates to apply to next item
            Dim nextY As Integer = pY
            Dim nextX As Integer = Integer.MinValue

            Dim spacingX As Integer = Integer.MinValue
            Dim imageHeight As Integer = Integer.MinValue
            Dim toggleHeight As Integer = Integer.MinValue

            Dim selectionRectangle As Rectangle = Rectangle.Empty

            Dim textRectangle As Rectangle = Rectangle.Empty
            Dim imageRectangle As Rectangle = Rectangle.Empty
            Dim toggleRectangle As Rectangle = Rectangle.Empty
            Dim toggleAreaRectangle As Rectangle = Rectangle.Empty

            If Visible = False Then
                ' A hidden node takes no row, and its children are skipped with it.
                Return New Point(pX, pY)
            End If

            spacingX = DpiContext.Scale(2)
            toggleHeight = DpiContext.Scale(9)
            ' The 9-unit glyph is centred vertically: if Scale returns its argument unchanged and
            ' pNodeHeight is 20, the top is pY + 10 - 4.5 = pY + 5.5, which is rounded to an
            ' integer.
            toggleRectangle = New Rectangle(pX + DpiContext.Scale(3), pY + (pNodeHeight / 2 - (toggleHeight / 2D)), toggleHeight, toggleHeight)
            ' The cached toggle hit area is wider than the glyph: it runs from 3 units left of pX
            ' over toggle width plus 6, inset 3 at top and bottom.
            toggleAreaRectangle = New Rectangle(pX - DpiContext.Scale(3), pY + DpiContext.Scale(3), toggleHeight + DpiContext.Scale(6), pNodeHeight - DpiContext.Scale(6))

            imageHeight = DpiContext.Scale(16)
            ' Continuing the example with pX = 0, the toggle's right edge is 12, so the image
            ' starts at 12 + 4 + 2 = 18.
            imageRectangle = New Rectangle(toggleRectangle.Right + DpiContext.Scale(4) + spacingX, pY + (pNodeHeight / 2 - (imageHeight / 2D)), imageHeight, imageHeight)

            Dim textSize As SizeF = GdiPlusRenderer.MeasureText(pDevice, GdiPlusTextLine.Parse(Text), pFont)
            ' The text is inset by half the spare row height, and the selection width adds all of
            ' it, so padding is equal on both sides. With a row of 20 and text 14 high, that is 3
            ' units each side.
            textRectangle = New Rectangle(imageRectangle.Right + spacingX + (pNodeHeight - textSize.Height) / 2, pY, textSize.Width, pNodeHeight)
            selectionRectangle = New Rectangle(imageRectangle.Right + spacingX, pY, textSize.Width + pNodeHeight - textSize.Height, pNodeHeight)

            Dim visiblityRectangle As Rectangle = New Rectangle(pX, pY, selectionRectangle.Width, pNodeHeight)

            ' The glyph appears only if some direct child is visible, but the toggle area is
            ' cached either way.
            If HasVisibleChildNode Then
                If Expanded Then
                    pDevice.DrawImage(My.Resources.Image_Collapse_009, toggleRectangle)
                Else
                    pDevice.DrawImage(My.Resources.Image_Expand_009, toggleRectangle)
                End If
            End If

            pDevice.DrawImage(Image, imageRectangle)

            If Selected Then
                pDevice.FillRectangle(SystemBrushes.Highlight, selectionRectangle)

                GdiPlusRenderer.RenderText(pDevice, textRectangle, Text, pFont, Color.FromKnownColor(KnownColor.HighlightText), HorizontalContentAlignment.Left, VerticalContentAlignment.Middle, False)
            Else
                GdiPlusRenderer.RenderText(pDevice, textRectangle, Text, pFont, Color.Black, HorizontalContentAlignment.Left, VerticalContentAlignment.Middle, False)
            End If

            nextY = nextY + pNodeHeight
            nextX = selectionRectangle.Right
            ' Children start at this node's image column, which indents each level. nextY is
            ' threaded through them, so each child lands below the previous child's whole subtree.
            If Nodes.Count > 0 AndAlso Expanded Then
                For Each node As TreeNode In Nodes
                    Dim local As Point = node.Render(pDevice, pFont, imageRectangle.X, nextY, pNodeHeight)

                    If local.X > nextX Then
                        nextX = local.X
                    End If

                    nextY = local.Y
                Next
            End If

            CachedToggleRectangle = toggleAreaRectangle
            CachedSelectionRectangle = selectionRectangle

            Return New Point(nextX, nextY)
        End Function

        ''' <summary>
        ''' Sets only the link; nothing is notified and no collection is changed.
        ''' </summary>
        Friend Sub SetParentContainer(pContainer As ITreeNodeContainer)
            m_ParentContainer = pContainer
        End Sub

        Private Function GetTreeView() As TreeView
            Dim container As ITreeNodeContainer = ParentContainer
            ' Climbs one container at a time until it reaches a TreeView or runs out of parents,
            ' so nodes at any depth find their view.
            Do While True
                If container Is Nothing Then
                    Return Nothing
                End If

                If TypeOf container Is TreeView Then
                    Return container
                End If

                container = container.ParentContainer
            Loop
        End Function

        Friend Function HasVisibleChildNode() As Integer
            ' Looks only at direct children; an empty collection gives False.
            For Each node As TreeNode In Nodes
                If node.Visible Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Sub NotifyContentChanged() Implements ITreeNodeContainer.NotifyContentChanged
            ' The change bubbles up one parent at a time; a detached node drops it.
            If ParentContainer Is Nothing = False Then
                ParentContainer.NotifyContentChanged()
            End If
        End Sub
    End Class
End Namespace
