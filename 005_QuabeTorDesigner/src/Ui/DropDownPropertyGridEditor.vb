' Shows a drop-down of DropDownItem entries and exposes the selected entry's Tag as the editor's
' value, matching values with Data.DataSupporter.AreValuesEqual rather than by item identity. To
' refill the list without spurious commits, call RememberSelection, then ClearItems and AddItems,
' then RestoreSelectionOrFirst. While a selection is remembered, selection changes do not raise
' ValueCommitted.
Namespace Ui
Friend Class DropDownPropertyGridEditor
    Inherits InputFieldPropertyGridEditor

    Friend Property Value() As Object
        Get
            If (Not HasSelection()) Then Return Nothing

            Return DirectCast(DropDownFld.SelectedItem, DropDownItem).Tag
        End Get
        Set(ByVal value As Object)
            For Each lItemObject In DropDownFld.Items
                If (Data.DataSupporter.AreValuesEqual(DirectCast(lItemObject, DropDownItem).Tag, value)) Then
                    DropDownFld.SelectedItem = lItemObject
                    Return
                End If
            Next

            DropDownFld.SelectedItem = Nothing
        End Set
    End Property

    ''' <summary>
    ''' True from RememberSelection until RestoreSelectionOrFirst, and blocks ValueCommitted in the
    ''' selection handler.
    ''' </summary>
    Private Property RememberedSelection() As Boolean

    Private Property RememberedSelectionValue() As Object

    ''' <summary>
    ''' Initializes a new instance of the <see cref="DropDownPropertyGridEditor" /> class.
    ''' </summary>
    Public Sub New()
        RememberedSelection = False
        RememberedSelectionValue = Nothing
        InitializeComponent()
    End Sub

    Friend Overrides Sub ApplyLayout()
        MyBase.ApplyLayout()

        With DropDownFld
            .Font = DpiContext.Scale(FontManager.GetNormalUiFont(9, FontStyle.Regular))
            ' Centres the field vertically and reuses that gap as the left and right inset. For
            ' example, container height 30 and field height 22 give Top 4, Left = container Left +
            ' 4 and Width = container Width - 8.
            .Top = (FieldContainerPnl.Height / 2) - (DropDownFld.Height / 2)
            .Left = FieldContainerPnl.Left + .Top
            .Width = FieldContainerPnl.Width - (2 * .Top)
        End With
    End Sub

    Friend Sub ClearItems()
        DropDownFld.Items.Clear()
    End Sub

    Friend Sub AddItems(ByVal ParamArray pItems() As DropDownItem)
        For Each lDropDownItem In pItems
            DropDownFld.Items.Add(lDropDownItem)
        Next
    End Sub

    Private Function ContainsItem(ByVal pValue As Object) As Boolean
        For Each lItemObject In DropDownFld.Items
            If (Data.DataSupporter.AreValuesEqual(DirectCast(lItemObject, DropDownItem).Tag, pValue)) Then
                Return True
            End If
        Next

        Return False
    End Function

    Friend Function HasSelection() As Boolean
        If (DropDownFld.SelectedItem Is Nothing) Then Return False

        Return True
    End Function

    Friend Function GetValueAs(Of T)() As T
        ' With no selection this returns the default of T, such as 0 for Integer. Otherwise the
        ' Tag must be of type T, or DirectCast throws.
        If (DropDownFld.SelectedItem Is Nothing) Then Return Nothing

        Return DirectCast(DirectCast(DropDownFld.SelectedItem, DropDownItem).Tag, T)
    End Function

    Friend Sub SelectFirst()
        If (DropDownFld.Items.Count = 0) Then
            DropDownFld.SelectedItem = Nothing
        Else
            DropDownFld.SelectedIndex = 0
        End If
    End Sub

    Friend Sub RememberSelection()
        RememberedSelection = True
        RememberedSelectionValue = Value
    End Sub

    Friend Sub RestoreSelectionOrFirst()
        ' On a match the flag is cleared only after Value is assigned, so reselecting commits
        ' nothing. In the fallback it is cleared first, so moving to the first item raises
        ' ValueCommitted.
        If (ContainsItem(RememberedSelectionValue)) Then
            Value = RememberedSelectionValue
            RememberedSelection = False
        Else
            RememberedSelection = False
            SelectFirst()
        End If
    End Sub

    Private Sub DropDownFld_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DropDownFld.SelectedIndexChanged
        If (RememberedSelection) Then Return

        RaiseValueCommitted()
    End Sub

End Class
End Namespace
