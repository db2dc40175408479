' Keeps a flat list of pivot groups. GetDimensionGroups returns a new list with only the groups of
' the requested cell type, in stored order, and it is empty if none match.
Namespace Data

  Friend Class DataTablePivotLayout

    Friend ReadOnly Property DimensionGroups As New List(Of DataTablePivotGroup)

    Friend Function GetDimensionGroups(ByVal pType As DataTableCellType) As IEnumerable(Of DataTablePivotGroup)
      Dim lDimensionGroups As New List(Of DataTablePivotGroup)
      For Each lDimensionGroup In Me.DimensionGroups
        If lDimensionGroup.Type = pType Then lDimensionGroups.Add(lDimensionGroup)
      Next
      Return lDimensionGroups
    End Function

  End Class

End Namespace
