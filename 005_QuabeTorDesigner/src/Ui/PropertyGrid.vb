' A property grid control that gathers category and editor child controls, stacks them in a
' scrollable container pane under a title label, and saves the bound entity whenever an editor
' commits a value. Initialize must run first: it groups editors under the category before them in
' tab order, moves everything into the container pane and subscribes to commits. SetEntity then
' loads an entity inside two nested counting scopes defined at the bottom. The update scope defers
' PerformLayouting until the last scope closes, and the data-loading scope drops commits so that
' values loaded into editors are not saved back.
Imports QuabeTor.Designer.Data

Namespace Ui
Partial Friend Class PropertyGrid
    Inherits BaseControl

#Region "Events"
#Region "Event: NameCommitted"
    ''' <summary>
    ''' Raised after a save only when the committing editor is the one returned by GetNameEditor,
    ''' carrying that editor's current value.
    ''' </summary>
    Friend Event NameCommitted(pNewName As String)
#End Region
#End Region

#Region "Properties"
#Region "Property: Categories"
    ''' <summary>
    ''' Filled once by Initialize in tab order; every loop over editors in this class walks this
    ''' list, category by category.
    ''' </summary>
    Private ReadOnly Property Categories As New List(Of PropertyGridCategory)
#End Region
#Region "Property: Entity"
    Protected Property Entity As QuabeTor.Interop.EntityStructure = Nothing
#End Region
#Region "Property: SuppressLayoutingTokenCount"
    ''' <summary>
    ''' Number of live PropertyGridUpdateContext scopes; while above zero, PerformLayouting only
    ''' records the request in LayoutingRegistered.
    ''' </summary>
    Private Property SuppressLayoutingTokenCount As Integer = 0
#End Region
#Region "Property: LayoutingRegistered"
    ''' <summary>
    ''' Set when a layout was requested during suppression, so the closing update scope knows to run
    ''' one deferred layout.
    ''' </summary>
    Private Property LayoutingRegistered As Boolean = False
#End Region
#Region "Property: HasPerformedLayouting"
    Private Property HasPerformedLayouting As Boolean = False
#End Region
#Region "Property: SuppressValueCommittedTokenCount"
    ''' <summary>
    ''' Number of live PropertyGridDataLoadingContext scopes; while above zero,
    ''' PropertyGridEditor_ValueCommitted returns without saving.
    ''' </summary>
    Private Property SuppressValueCommittedTokenCount() As Integer = 0
#End Region

    Friend ReadOnly Property SuppressValueCommits As Boolean
        Get
            If (SuppressValueCommittedTokenCount = 0) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
#End Region

#Region "Initialization"
#Region "Method: Initialize"
    ''' <summary>
    ''' Components are read in TabIndex order: each category starts a new group and each editor
    ''' joins the latest group. For example, Category A(0), Editor x(1), Editor y(2), Category B(3),
    ''' Editor z(4) gives A the editors x and y, and B the editor z.
    ''' </summary>
    Friend Sub Initialize()
        'enumerate all components and add them to the internal structure
        Dim qTabIndex As Integer = Integer.MinValue
        Dim qCurrentCategory As PropertyGridCategory
        Dim qCategories As New List(Of PropertyGridCategory)
        Dim qCategoryEditors As New List(Of List(Of PropertyGridEditor))
        ' The data-loading scope keeps any commits raised while categories and editors initialise
        ' from reaching SaveEntity.
        Using DataContext.CreateLock()
            Using CreateDataLoadingContext()
                For Each qComponent In GetComponents()
                    If (TypeOf qComponent Is PropertyGridCategory) Then
                        qCategories.Add(CType(qComponent, PropertyGridCategory))
                        qCategoryEditors.Add(New List(Of PropertyGridEditor))
                    End If

                    If (TypeOf qComponent Is PropertyGridEditor) Then
                        If (qCategories.Count = 0) Then
                            Throw New Exception("A property grid editor cannot be the first component of a property grid.")
                        End If

                        qCategoryEditors.Last.Add(CType(qComponent, PropertyGridEditor))
                    End If
                Next

                For qIndex = 0 To qCategories.Count - 1
                    qCategories(qIndex).Initialize(Me, qCategoryEditors(qIndex))
                    Categories.Add(qCategories(qIndex))
                Next

                'move components to container pane;
                For Each qComponent In GetComponents()
                    ' Components move into ContainerPnl so they scroll with it, and GetComponents
                    ' must run before this point because it only reads the grid's own Controls.
                    Controls.Remove(qComponent)
                    ContainerPnl.Controls.Add(qComponent)
                Next

                'push buffer into container so we can easier organize our z-order
                Controls.Remove(BufferPnl)
                ' The buffer pane joins the container so the layout pass can place it after the
                ' last category.
                ContainerPnl.Controls.Add(BufferPnl)

                'set the TabIndex
                qTabIndex = 0
                ' Editors are renumbered 0, 1, 2… in category order, so the keyboard tab order
                ' follows the grouping; categories keep their earlier TabIndex.
                For Each qCurrentCategory In qCategories
                    For Each qEditor In qCurrentCategory.Editors
                        qEditor.TabIndex = qTabIndex
                        qTabIndex += 1
                    Next
                Next

                'register supported events
                For Each qCurrentCategory In qCategories
                    For Each qEditor In qCurrentCategory.Editors
                        ' Handlers are added only here, so a second call to Initialize would
                        ' subscribe again and append the categories a second time.
                        AddHandler qEditor.ValueCommitted, AddressOf PropertyGridEditor_ValueCommitted
                    Next
                Next
            End Using
        End Using
    End Sub
#End Region

#Region "Method: PerformLayouting"
    ''' <summary>
    ''' The method works in two passes. The first computes every category's layout, and the second
    ''' applies the layout to each category and its editors. The buffer pane then goes below the
    ''' content, the container is sized, and the scroll bar is fitted to the overflow.
    ''' </summary>
    Friend Sub PerformLayouting()
        Dim qNewHeight As Integer = Integer.MinValue

        Dim qLastVScrollBarPosition As Integer = Integer.MinValue

        If (SuppressLayoutingTokenCount > 0) Then
            LayoutingRegistered = True
            Return
        End If

        LayoutingRegistered = False

        ' Remembered so that a relayout keeps the user's scroll position, clamped later to the new
        ' range.
        qLastVScrollBarPosition = VerticalSbr.Value

        'set the position/size of the title lbl...
        With TitleLbl
            .Top = 0
            .Left = 0
            .Width = ClientRectangle.Width
            .Height = DpiContext.Scale(25)
        End With

        'set the position/size of the container pane...
        '(its size is set to client-rectangle-width, minus some space for a vertical ScrollBar)
        '(later-on we will resize the container again, so it can hold all its sub-components)
        With ContainerPnl
            .Top = TitleLbl.Bottom
            .Left = 0
            ' The container leaves room for a scroll bar Scale(16.67) wide; the bar starts at
            ' width − Scale(16.67) + 1, so the two overlap by one pixel.
            .Width = ClientRectangle.Width - DpiContext.Scale(16.67) + 2
            .Height = qNewHeight
        End With

        'set the position/size of the vertical ScrollBar...
        With VerticalSbr
            .Top = TitleLbl.Bottom
            .Left = ClientRectangle.Width - DpiContext.Scale(16.67) + 1
            .Height = ClientRectangle.Height - .Top
            .Width = DpiContext.Scale(16.67)
            .Enabled = False
        End With
        qNewHeight = 0

        'preliminary layouting -> categories
        For Each qCategory In Categories
            ' Each category receives the running top and the container width and returns the next
            ' running height, so categories stack without gaps.
            qNewHeight = qCategory.CalculateLayout(qNewHeight, ContainerPnl.Width)
        Next

        'apply calculated layout
        For Each qCategory In Categories
            ' Layout is applied only after every category has been calculated.
            qCategory.ApplyLayout()

            For Each qEditor In qCategory.Editors
                qEditor.ApplyLayout()
            Next
        Next

        'set position/size of the buffer pane
        With BufferPnl
            .Top = qNewHeight
            .Left = 0
            .Width = ContainerPnl.Width - VerticalSbr.Width
            .Height = DpiContext.Scale(50)

            qNewHeight += .Height
        End With

        'set the position/size of the container pane...
        With ContainerPnl
            .Top = TitleLbl.Bottom
            .Left = 0
            .Width = ClientRectangle.Width - DpiContext.Scale(16.67) + 2
            ' The container is at least as tall as the visible area below the title, so short
            ' content still fills the control.
            .Height = System.Math.Max(qNewHeight, ClientRectangle.Height - .Top)
        End With

        'justify the vertical scroll-bar
        If (ContainerPnl.Bottom > ClientRectangle.Bottom) Then
            VerticalSbr.Enabled = True
            VerticalSbr.LargeChange = CDec(ContainerPnl.Bottom - ClientRectangle.Bottom - 1) / 2.5D
            VerticalSbr.Maximum = ContainerPnl.Bottom - ClientRectangle.Bottom - 1 + VerticalSbr.LargeChange

            ' The old position is clamped to the largest reachable value, because the content may
            ' have shrunk.
            VerticalSbr.Value = Math.Min(qLastVScrollBarPosition, VerticalSbr.Maximum - VerticalSbr.LargeChange + 1)

            ' Called directly because ContainerPnl.Top was just reset to TitleLbl.Bottom, and
            ' assigning an unchanged Value would not reapply the scroll offset.
            VerticalSbr_ValueChanged(Nothing, Nothing)
        Else
            VerticalSbr.Enabled = False
            ' With Value 0, the container stays directly under the title, where it was placed
            ' above.
            VerticalSbr.Value = 0
        End If

        HasPerformedLayouting = True
    End Sub
#End Region

#Region "NotifyRequiresLayouting"
    Friend Sub NotifyRequiresLayouting()
        PerformLayouting()
    End Sub
#End Region
#End Region

#Region "Methods"
#Region "Method: LoadSupportingData"
    ''' <summary>
    ''' Forwards to every editor of every category; derived grids may override.
    ''' </summary>
    Friend Overridable Sub LoadSupportingData()
        For Each qCategory In Categories
            For Each qEditor In qCategory.Editors
                qEditor.LoadSupportingData()
            Next
        Next
    End Sub
#End Region

#Region "Method: GetTitle"
    ''' <summary>
    ''' Derived grids must override this, because SetEntity reaches it through UpdateTitle and the
    ''' base version throws.
    ''' </summary>
    Protected Overridable Function GetTitle() As String
        Throw New Exception("The property grid does not implement 'GetTitle'.")
    End Function

    Private Sub UpdateTitle()
        TitleLbl.Text = GetTitle()
    End Sub
#End Region

#Region "Method: CreateUpdateContext"
    Friend Function CreateUpdateContext() As PropertyGridUpdateContext
        Return New PropertyGridUpdateContext(Me)
    End Function
#End Region

#Region "Method: CreateDataLoadingContext"
    Friend Function CreateDataLoadingContext() As PropertyGridDataLoadingContext
        Return New PropertyGridDataLoadingContext(Me)
    End Function
#End Region

#Region "Method: SetEntity"
    ''' <summary>
    ''' The scopes close in reverse order. Commit suppression ends first, then the update scope runs
    ''' any layout requested while the entity was loaded, title and editors included.
    ''' </summary>
    Friend Sub SetEntity(pEntity As QuabeTor.Interop.EntityStructure)
        Using DataContext.CreateLock()
            Using CreateUpdateContext()
                Using CreateDataLoadingContext()
                    Entity = pEntity

                    ' Supporting data is loaded into the editors before LoadEntity fills them with
                    ' the entity's values.
                    LoadSupportingData()
                    LoadEntity()
                    UpdateTitle()
                    UpdateUi()
                End Using
            End Using
        End Using
    End Sub
#End Region

#Region "Method: LoadEntity (abstract)"
    ''' <summary>
    ''' Base version does nothing; derived grids copy the Entity into their editors here.
    ''' </summary>
    Protected Overridable Sub LoadEntity()
    End Sub
#End Region

#Region "Method: SaveEntity"
    ''' <summary>
    ''' Called under a DataContext lock for each commit that is not suppressed; the base version
    ''' does nothing.
    ''' </summary>
    Friend Overridable Sub SaveEntity()
    End Sub
#End Region

#Region "Method: GetComponents"
    ''' <summary>
    ''' Only direct children of the grid are returned, so after Initialize has moved the components
    ''' into ContainerPnl the result is empty.
    ''' </summary>
    Private Function GetComponents() As IEnumerable(Of PropertyGridComponent)
        Dim qResult As New List(Of PropertyGridComponent)

        For Each qComponent In Controls
            If (TypeOf qComponent Is PropertyGridComponent) Then
                qResult.Add(CType(qComponent, PropertyGridComponent))
            End If
        Next

        ' LINQ ordering is stable, so components with equal TabIndex keep their order in Controls.
        Return From qComponent In qResult
               Select qComponent
               Order By qComponent.TabIndex
    End Function
#End Region

#Region "GetNameEditor"
    ''' <summary>
    ''' With the default Nothing, no editor matches in PropertyGridEditor_ValueCommitted, so
    ''' NameCommitted is never raised.
    ''' </summary>
    Protected Overridable Function GetNameEditor() As TextPropertyGridEditor
        Return Nothing
    End Function
#End Region

#Region "Method: FocusFirstEditor"
    Friend Sub FocusFirstEditor()
        ' First throws on an empty sequence, so this needs at least one category whose first
        ' editor exists.
        Categories.First.Editors.First.Focus()
    End Sub
#End Region

#Region "Method: GetCategory"
    ''' <summary>
    ''' Climbs from the editor through its parents until it finds a control whose parent is
    ''' ContainerPnl, then returns the category listing that control. After Initialize, editors are
    ''' direct children of ContainerPnl, so the first step normally matches.
    ''' </summary>
    Friend Function GetCategory(pEditor As PropertyGridEditor) As PropertyGridCategory
        Dim qParent As Control

        qParent = pEditor.Parent

        Dim qIterator As Control = pEditor
        Do
            qParent = qIterator.Parent
            If (qParent Is ContainerPnl) Then
                For Each qCategory In Categories
                    If (qCategory.Editors.Contains(qIterator)) Then
                        Return qCategory
                    End If
                Next

                Debugger.Break()
            End If

            qIterator = qParent
        Loop
    End Function
#End Region

#Region "Method: UpdateUi"
    ''' <summary>
    ''' Forwards to every editor of every category; derived grids may override.
    ''' </summary>
    Friend Overridable Sub UpdateUi()
        For Each qCategory In Categories
            For Each qEditor In qCategory.Editors
                qEditor.UpdateUi()
            Next
        Next
    End Sub
#End Region

#Region "Event: PropertyGridEditor_ValueCommitted"
    ''' <summary>
    ''' A commit is ignored when no entity is bound or while a data-loading scope is open. Otherwise
    ''' the entity is saved under the data lock, and only a commit from the name editor also
    ''' refreshes the title and raises NameCommitted.
    ''' </summary>
    Private Sub PropertyGridEditor_ValueCommitted(pEditor As PropertyGridEditor)
        If (Entity Is Nothing OrElse SuppressValueCommittedTokenCount > 0) Then
            Return
        End If

        Using DataContext.CreateLock()
            SaveEntity()
        End Using

        ' Reference comparison against whatever GetNameEditor currently returns.
        If (Not (pEditor Is GetNameEditor())) Then
            Return
        End If

        UpdateTitle()
        RaiseEvent NameCommitted(GetNameEditor().Value)
    End Sub
#End Region

#Region "Event: VerticalSbr_ValueChanged"
    Private Sub VerticalSbr_ValueChanged(sender As Object, e As EventArgs) Handles VerticalSbr.ValueChanged
        ' The container moves up by the scroll value; for example, Value 251 puts its top 251
        ' pixels above the title's bottom.
        ContainerPnl.Top = TitleLbl.Bottom + -1 * VerticalSbr.Value
    End Sub
#End Region
#End Region

#Region "Classes"
#Region "Class: PropertyGridUpdateContext"
    ''' <summary>
    ''' A counting scope that may be nested. Layout requested while any scope is open runs once,
    ''' when the outermost scope is disposed.
    ''' </summary>
    Friend Class PropertyGridUpdateContext
        Inherits Object
        Implements IDisposable

#Region "Properties"
#Region "Property: Grid"
        Private ReadOnly Property Grid As PropertyGrid = Nothing
#End Region
#Region "Property: IsDisposed"
        Private Property IsDisposed As Boolean = False
#End Region
#End Region

#Region "Constructor"
        Friend Sub New(pGrid As PropertyGrid)
            MyBase.New()

            Grid = pGrid

            'increment token-count
            Grid.SuppressLayoutingTokenCount += 1
        End Sub
#End Region

#Region "IDisposable Support"
        Protected Overridable Sub Dispose(pDisposing As Boolean)
            ' A repeated Dispose returns here, so the counter drops only once per scope.
            If (IsDisposed = True) Then
                Exit Sub
            End If

            If (pDisposing = True) Then      'user-agent
                'decrement token count
                Grid.SuppressLayoutingTokenCount -= 1

                'check if anybody tried to perform a layouting during our lifetime..;
                If ((Grid.SuppressLayoutingTokenCount = 0) AndAlso (Grid.LayoutingRegistered = True)) Then
                    ' The deferred layout runs only when the last open scope closes and a request
                    ' was recorded in the meantime.
                    Grid.PerformLayouting()
                End If
            End If

            IsDisposed = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
#End Region

#Region "Class: PropertyGridDataLoadingContext"
    ''' <summary>
    ''' Same counting pattern as the update scope, but commits made while a scope is open are
    ''' dropped, not replayed on disposal.
    ''' </summary>
    Friend Class PropertyGridDataLoadingContext
        Implements IDisposable

#Region "Properties"
#Region "Property: Grid"
        Private ReadOnly Property Grid As PropertyGrid = Nothing
#End Region
#Region "Property: IsDisposed"
        Private Property IsDisposed As Boolean = False
#End Region
#End Region

#Region "Constructor"
        Friend Sub New(pGrid As PropertyGrid)
            MyBase.New()

            Grid = pGrid

            'increment token-count
            Grid.SuppressValueCommittedTokenCount += 1
        End Sub
#End Region

#Region "IDisposable Support"
        Protected Overridable Sub Dispose(pDisposing As Boolean)
            ' A repeated Dispose returns here, so SuppressValueCommittedTokenCount drops only once
            ' per scope.
            If (IsDisposed = True) Then
                Exit Sub
            End If

            If (pDisposing = True) Then      'user-agent
                'decrement token count
                Grid.SuppressValueCommittedTokenCount -= 1
            End If

            IsDisposed = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
#End Region
#End Region
End Class
End Namespace
