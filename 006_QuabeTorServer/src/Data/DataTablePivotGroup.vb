' Describes one node of a pivot header hierarchy: a range of consecutive indexes that share one
' header value. Each node links to its parent group and holds a list of child groups. Every field
' except the child list is fixed by the constructor.
Namespace Data

  Friend Class DataTablePivotGroup

    Friend ReadOnly Property Parent As DataTablePivotGroup = Nothing
    Friend ReadOnly Property Type As DataTableCellType = DataTableCellType.DataLeftHeader
    Friend ReadOnly Property FirstIndex As Integer = Integer.MinValue 'Inclusive.
    Friend ReadOnly Property LastIndex As Integer = Integer.MinValue 'Inclusive.
    Friend ReadOnly Property Count As Integer
      Get
        ' Both bounds are inclusive, so a group spanning indexes 3 to 5 has a count of 5 - 3 + 1 =
        ' 3.
        Return Me.LastIndex - Me.FirstIndex + 1
      End Get
    End Property
    Friend ReadOnly Property FirstCrossAxisIndex As Integer = Integer.MinValue 'Only set for the root child groups of the top headers.
    Friend ReadOnly Property Value As Object = Nothing
    Friend ReadOnly Property ChildGroups As New List(Of DataTablePivotGroup)

    Friend Sub New(ByVal pParent As DataTablePivotGroup,
                   ByVal pType As DataTableCellType,
                   ByVal pFirstIndex As Integer, ByVal pLastIndex As Integer,
                   ByVal pFirstCrossAxisIndex As Integer,
                   ByVal pValue As Object)
      Me.Parent = pParent
      Me.Type = pType
      Me.FirstIndex = pFirstIndex
      Me.LastIndex = pLastIndex
      Me.FirstCrossAxisIndex = pFirstCrossAxisIndex
      Me.Value = pValue
    End Sub

  End Class

End Namespace
