' Groups child PropertyGridEditor controls into one editor. Initialize collects them in TabIndex
' order and initializes each one. Layout, supporting data and ValueCommitted are passed to or from
' them in that same order. The children are stacked vertically, and their combined height becomes
' this editor's height.
Namespace Ui
Partial Class StackedPropertyGridEditor
    Inherits PropertyGridEditor

    Private ReadOnly Property Editors() As New List(Of PropertyGridEditor)

    Friend Overrides Sub Initialize(ByVal pGrid As PropertyGrid)
        MyBase.Initialize(pGrid)

        ' Ordering by TabIndex fixes both the stacking order and the order of the calls that
        ' follow.
        For Each qEditor In From qControl As Control In Me.Controls Select qControl Order By qControl.TabIndex
            If TypeOf qEditor Is PropertyGridEditor Then
                Me.Editors.Add(DirectCast(qEditor, PropertyGridEditor))
                Me.Editors.Last.Initialize(pGrid)
                ' A commit in any child is re-raised as a commit of the whole stack.
                AddHandler Me.Editors.Last.ValueCommitted, AddressOf Editor_ValueCommitted
            End If
        Next qEditor
    End Sub

    Friend Overrides Function CalculateLayout(ByVal pCurrentY As Integer, ByVal pWidth As Integer) As Integer
        Dim qHeight As Integer = Integer.MinValue

        MyBase.CalculatedVisibility = Me.Visible

        ' Children are laid out from y = 0, relative to this container. Each call returns the next
        ' free y, so the last one is the total height.
        qHeight = 0
        For Each qEditor In Me.Editors
            qHeight = qEditor.CalculateLayout(qHeight, pWidth)
        Next qEditor

        MyBase.CalculatedWidth = pWidth
        MyBase.CalculatedHeight = qHeight
        MyBase.CalculatedX = 0
        MyBase.CalculatedY = pCurrentY

        ' When the stack is not effectively visible, it takes no vertical space and the caller's y
        ' is returned unchanged.
        If MyBase.CalculatedEffectiveVisibility = False Then Return pCurrentY
        Return pCurrentY + MyBase.CalculatedHeight
    End Function

    Friend Overrides Sub ApplyLayout()
        MyBase.ApplyLayout()

        For Each qEditor In Me.Editors
            qEditor.ApplyLayout()
        Next qEditor
    End Sub

    Friend Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData()

        For Each qEditor In Me.Editors
            qEditor.LoadSupportingData()
        Next qEditor
    End Sub

#Region "Editor Events"
    Private Sub Editor_ValueCommitted(ByVal pEditor As PropertyGridEditor)
        MyBase.RaiseValueCommitted()
    End Sub
#End Region
End Class
End Namespace
