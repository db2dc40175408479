' Edits an ordered collection of expression structures in place: a list shows each expression's
' code, and a column of buttons beside it creates, edits, deletes and reorders entries. Assigning
' Value and every successful edit lead to ReloadData, which rebuilds the list from the collection
' and restores the previous selection by Id. Each change to the collection is reported through
' RaiseValueCommitted. Layout has two phases: CalculateLayout reserves a fixed scaled height, then
' ApplyLayout places the borders, the list and the buttons inside it. Which buttons are enabled
' depends on where the selected expression sits in the collection.
Imports System.ComponentModel
Imports QuabeTor.Interop

Namespace Ui
Partial Class ExpressionsPropertyGridEditor

    ''' <summary>
    ''' Setting Value stores the reference and rebuilds the list at once. Later Add, Remove and
    ''' Insert calls change this same collection object. If Value is Nothing, ReloadData returns
    ''' without clearing the list.
    ''' </summary>
    Friend Property Value As InteropStructureCollection(Of ExpressionStructure)
        Set(value As InteropStructureCollection(Of ExpressionStructure))
            m_Value = value
            ReloadData()
        End Set
        Get
            Return m_Value
        End Get
    End Property
    Private m_Value As InteropStructureCollection(Of ExpressionStructure) = Nothing

    ''' <summary>
    ''' Each ExpressionEditorForm opened from the create or edit button receives this value.
    ''' </summary>
    <Browsable(True)>
    Public Property ExpressionType As QuabeTor.Designer.Data.ExpressionType = Data.ExpressionType.DefaultDynamic

    ''' <summary>
    ''' The height is fixed at 169 scaled units: seven stacked 24-unit buttons take 168, and 1 more
    ''' is left for the bottom border. When the control is not effectively visible, pCurrentY is
    ''' returned unchanged, so the next element is placed without a gap.
    ''' </summary>
    Friend Overrides Function CalculateLayout(pCurrentY As Integer, pWidth As Integer) As Integer
        Me.CalculatedVisibility = Me.Visible
        Me.CalculatedWidth = pWidth
        Me.CalculatedHeight = Me.DpiContext.Scale(169)
        Me.CalculatedX = 0
        Me.CalculatedY = pCurrentY
        If Not Me.CalculatedEffectiveVisibility Then Return pCurrentY
        Return pCurrentY + Me.CalculatedHeight
    End Function

    Friend Overrides Sub ApplyLayout()
        MyBase.ApplyLayout()
        With LeftBorderPnl
            .Left = Me.DpiContext.Scale(7)
            .Top = 0
            .Width = 1
            .Height = Me.ClientRectangle.Height - 1
        End With
        With BottomBorderPnl
            .Left = 0
            .Top = Me.ClientRectangle.Height - Me.DpiContext.Scale(1)
            .Height = Me.DpiContext.Scale(1)
            .Width = Me.ClientRectangle.Width
        End With
        With ExpressionsLst
            .Left = LeftBorderPnl.Left
            .Top = 0
            ' The list fills the space left of the button column. For example, at scale 1 with a
            ' client width of 300, the width is 300 - 24 - 7 = 269.
            .Width = Me.ClientRectangle.Width - Me.DpiContext.Scale(24) - .Left
            .Height = Me.ClientRectangle.Height - BottomBorderPnl.Height
        End With
        ' The create button fixes the size and left edge of the column. Each later button copies
        ' them and sets Top to the Bottom of the button placed just before it, so these blocks
        ' must stay in this order.
        With CreateExpressionBtn
            .Width = Me.DpiContext.Scale(24)
            .Height = Me.DpiContext.Scale(24)
            .Top = 0
            .Left = Me.ClientRectangle.Width - .Width
            .Image = Me.DpiContext.Scale(My.Resources.Image_New_016)
        End With
        With EditExpressionBtn
            .Width = CreateExpressionBtn.Width
            .Height = CreateExpressionBtn.Height
            .Top = CreateExpressionBtn.Bottom
            .Left = CreateExpressionBtn.Left
            .Image = Me.DpiContext.Scale(My.Resources.Image_Edit_016)
        End With
        With DeleteExpressionBtn
            .Width = CreateExpressionBtn.Width
            .Height = CreateExpressionBtn.Height
            .Left = CreateExpressionBtn.Left
            .Top = EditExpressionBtn.Bottom
            .Image = Me.DpiContext.Scale(My.Resources.Image_Delete_016)
        End With
        With MoveExpressionCompletelyUpBtn
            .Width = CreateExpressionBtn.Width
            .Height = CreateExpressionBtn.Height
            .Left = CreateExpressionBtn.Left
            .Top = DeleteExpressionBtn.Bottom
            .Image = Me.DpiContext.Scale(My.Resources.Image_CompletelyUp_016)
        End With
        With MoveExpressionUpBtn
            .Width = CreateExpressionBtn.Width
            .Height = CreateExpressionBtn.Height
            .Left = CreateExpressionBtn.Left
            .Top = MoveExpressionCompletelyUpBtn.Bottom
            .Image = Me.DpiContext.Scale(My.Resources.Image_Up_016)
        End With
        With MoveExpressionDownBtn
            .Width = CreateExpressionBtn.Width
            .Height = CreateExpressionBtn.Height
            .Left = CreateExpressionBtn.Left
            .Top = MoveExpressionUpBtn.Bottom
            .Image = Me.DpiContext.Scale(My.Resources.Image_Down_016)
        End With
        With MoveExpressionCompletelyDownBtn
            .Width = CreateExpressionBtn.Width
            .Height = CreateExpressionBtn.Height
            .Left = CreateExpressionBtn.Left
            .Top = MoveExpressionDownBtn.Bottom
            .Image = Me.DpiContext.Scale(My.Resources.Image_CompletelyDown_016)
        End With
    End Sub

    ''' <summary>
    ''' Rebuilds every list item from Value, using the expression's Code as the text and the
    ''' structure itself as the Tag, then tries to reselect the expression that was selected before.
    ''' </summary>
    Friend Sub ReloadData()
        Dim lListItem As ListItem = Nothing
        Dim lSelectedId As Guid = Guid.Empty
        If Me.Value Is Nothing Then Exit Sub

        ' The Id is captured before Clear, because clearing the items removes the current
        ' selection.
        If Me.ExpressionsLst.SelectedItem IsNot Nothing Then
            lSelectedId = DirectCast(Me.ExpressionsLst.SelectedItem.Tag, ExpressionStructure).Id
        End If

        ' The rebuild runs inside the list's update context.
        Using Me.ExpressionsLst.CreateUpdateContext
            With Me.ExpressionsLst.Items
                .Clear()
                For Each lExpression As ExpressionStructure In Me.Value
                    lListItem = New ListItem
                    lListItem.Image = My.Resources.Image_Expression_016
                    lListItem.Text = lExpression.Code
                    lListItem.Tag = lExpression
                    .Add(lListItem)
                Next
            End With
        End Using

        ' Matching uses Id rather than the ListItem object, because every item was just recreated.
        ' Guid.Empty means there is nothing to restore, so an expression whose own Id is empty is
        ' never reselected. A deleted expression is not found, so the list is left with no
        ' selection.
        If lSelectedId <> Guid.Empty Then
            For Each lObject As Object In Me.ExpressionsLst.Items
                Dim lItem As ListItem = CType(lObject, ListItem)
                If DirectCast(lItem.Tag, ExpressionStructure).Id = lSelectedId Then
                    Me.ExpressionsLst.SelectedItem = lItem
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The expression is removed and inserted one slot earlier. For example, an expression at index
    ''' 3 ends at index 2. At index 0 nothing changes and no commit is raised.
    ''' </summary>
    Private Sub MoveExpressionUp(pExpression As ExpressionStructure)
        Dim lIndex As Integer = Integer.MinValue
        lIndex = Me.Value.IndexOf(pExpression)
        If lIndex = 0 Then Exit Sub
        Me.Value.Remove(pExpression)
        Me.Value.Insert(lIndex - 1, pExpression)
        Me.RaiseValueCommitted()
    End Sub
    ''' <summary>
    ''' Moves the expression to index 0 unless it is already there.
    ''' </summary>
    Private Sub MoveExpressionCompletelyUp(pExpression As ExpressionStructure)
        If Me.Value.IndexOf(pExpression) = 0 Then Exit Sub
        Me.Value.Remove(pExpression)
        Me.Value.Insert(0, pExpression)
        Me.RaiseValueCommitted()
    End Sub
    ''' <summary>
    ''' After Remove, the element that followed has shifted into lIndex, so inserting at lIndex + 1
    ''' puts the moved expression after it. For example, with 5 items, the one at index 1 ends at
    ''' index 2. The last item is left in place.
    ''' </summary>
    Private Sub MoveExpressionDown(pExpression As ExpressionStructure)
        Dim lIndex As Integer = Integer.MinValue
        lIndex = Me.Value.IndexOf(pExpression)
        If lIndex = Me.Value.Count - 1 Then Exit Sub
        Me.Value.Remove(pExpression)
        Me.Value.Insert(lIndex + 1, pExpression)
        Me.RaiseValueCommitted()
    End Sub
    ''' <summary>
    ''' Moves the expression to the end using Add unless it is already last.
    ''' </summary>
    Private Sub MoveExpressionCompletelyDown(pExpression As ExpressionStructure)
        If Me.Value.IndexOf(pExpression) = Me.Value.Count - 1 Then Exit Sub
        Me.Value.Remove(pExpression)
        Me.Value.Add(pExpression)
        Me.RaiseValueCommitted()
    End Sub

    ''' <summary>
    ''' Edit and delete only need a selection. The move buttons also compare the selected instance
    ''' by reference with the collection's first and last elements. With a single expression, all
    ''' four move buttons are disabled.
    ''' </summary>
    Private Sub ExpressionsLst_SelectedItemChanged() Handles ExpressionsLst.SelectedItemChanged
        If Me.ExpressionsLst.SelectedItem Is Nothing Then
            Me.EditExpressionBtn.Enabled = False
            Me.DeleteExpressionBtn.Enabled = False
            Me.MoveExpressionCompletelyUpBtn.Enabled = False
            Me.MoveExpressionUpBtn.Enabled = False
            Me.MoveExpressionDownBtn.Enabled = False
            Me.MoveExpressionCompletelyDownBtn.Enabled = False
        Else
            Dim lExpression As ExpressionStructure = CType(Me.ExpressionsLst.SelectedItem.Tag, ExpressionStructure)
            Me.EditExpressionBtn.Enabled = True
            Me.DeleteExpressionBtn.Enabled = True

            If lExpression IsNot System.Linq.Enumerable.First(Of ExpressionStructure)(Me.Value) Then
                Me.MoveExpressionCompletelyUpBtn.Enabled = True
                Me.MoveExpressionUpBtn.Enabled = True
            Else
                Me.MoveExpressionCompletelyUpBtn.Enabled = False
                Me.MoveExpressionUpBtn.Enabled = False
            End If

            If lExpression IsNot System.Linq.Enumerable.Last(Of ExpressionStructure)(Me.Value) Then
                Me.MoveExpressionDownBtn.Enabled = True
                Me.MoveExpressionCompletelyDownBtn.Enabled = True
            Else
                Me.MoveExpressionDownBtn.Enabled = False
                Me.MoveExpressionCompletelyDownBtn.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking an item runs the same path as the edit button. The Nothing arguments work
    ''' because that handler reads neither of them.
    ''' </summary>
    Private Sub ExpressionsLst_ItemDoubleClicked() Handles ExpressionsLst.ItemDoubleClicked
        Call Me.EditExpressionBtn_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The form is disposed by Using whether the dialog is confirmed or not. Only on OK is the
    ''' editor's Expression appended, the list rebuilt and the change committed.
    ''' </summary>
    Private Sub CreateExpressionBtn_Click(sender As Object, e As System.EventArgs) Handles CreateExpressionBtn.Click
        Using lEditor As New ExpressionEditorForm(ExpressionType)
        If lEditor.ShowDialog() = DialogResult.OK Then
            Me.Value.Add(lEditor.Expression)
            Me.ReloadData()
            Me.RaiseValueCommitted()
        End If
        End Using
    End Sub
    ''' <summary>
    ''' The selected structure is handed to the editor. Value itself is not changed here, so the
    ''' rebuilt list shows whatever state that same instance holds after the dialog closes.
    ''' </summary>
    Private Sub EditExpressionBtn_Click(sender As Object, e As System.EventArgs) Handles EditExpressionBtn.Click
        Dim lExpression As ExpressionStructure = Nothing
        If Me.ExpressionsLst.SelectedItem Is Nothing Then Exit Sub
        lExpression = DirectCast(Me.ExpressionsLst.SelectedItem.Tag, ExpressionStructure)
        Using lEditor As New ExpressionEditorForm(ExpressionType) With {.Expression = lExpression}
        If lEditor.ShowDialog() = DialogResult.OK Then
            Me.ReloadData()
            Me.RaiseValueCommitted()
        End If
        End Using
    End Sub
    ''' <summary>
    ''' Nothing is removed unless the user answers Yes to the localized confirmation.
    ''' </summary>
    Private Sub DeleteExpressionBtn_Click(sender As Object, e As System.EventArgs) Handles DeleteExpressionBtn.Click
        If Me.ExpressionsLst.SelectedItem Is Nothing Then Exit Sub
        If MessageBox.Show(QuabeTor.Designer.Runtime.RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Text@]"),
                           QuabeTor.Designer.Runtime.RuntimeContext.Localize("[@Designer.Phrase.Message.ReallyDeleteItem.Title@]"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
            Me.Value.Remove(CType(Me.ExpressionsLst.SelectedItem.Tag, ExpressionStructure))
            Me.ReloadData()
            ' Called directly so the button states match the list after deletion, where the
            ' removed expression can no longer be reselected.
            Call Me.ExpressionsLst_SelectedItemChanged()
            Me.RaiseValueCommitted()
        End If
    End Sub

    ''' <summary>
    ''' Each move method raises the commit itself, before this reload. ReloadData then reselects the
    ''' moved expression by Id, so repeated clicks keep moving the same entry.
    ''' </summary>
    Private Sub MoveExpressionCompletelyUpBtn_Click(sender As Object, e As System.EventArgs) Handles MoveExpressionCompletelyUpBtn.Click
        If Me.ExpressionsLst.SelectedItem Is Nothing Then Exit Sub
        Call Me.MoveExpressionCompletelyUp(CType(Me.ExpressionsLst.SelectedItem.Tag, ExpressionStructure))
        Me.ReloadData()
    End Sub
    Private Sub MoveExpressionUpBtn_Click(sender As Object, e As System.EventArgs) Handles MoveExpressionUpBtn.Click
        If Me.ExpressionsLst.SelectedItem Is Nothing Then Exit Sub
        Call Me.MoveExpressionUp(CType(Me.ExpressionsLst.SelectedItem.Tag, ExpressionStructure))
        Me.ReloadData()
    End Sub
    Private Sub MoveExpressionDownBtn_Click(sender As Object, e As System.EventArgs) Handles MoveExpressionDownBtn.Click
        If Me.ExpressionsLst.SelectedItem Is Nothing Then Exit Sub
        Call Me.MoveExpressionDown(CType(Me.ExpressionsLst.SelectedItem.Tag, ExpressionStructure))
        Me.ReloadData()
    End Sub
    Private Sub MoveExpressionCompletelyDownBtn_Click(sender As Object, e As System.EventArgs) Handles MoveExpressionCompletelyDownBtn.Click
        If Me.ExpressionsLst.SelectedItem Is Nothing Then Exit Sub
        Call Me.MoveExpressionCompletelyDown(CType(Me.ExpressionsLst.SelectedItem.Tag, ExpressionStructure))
        Me.ReloadData()
    End Sub

End Class
End Namespace
