Namespace Data
''' <summary>
''' GetRightBorderFromLastLeftHeaderCell is 0, so it applies whenever no behavior has been chosen.
''' </summary>
Friend Enum DataTableCellIndentationBehavior As Byte

#Region "Values"

  ''' <summary>
  ''' If some cell does not have cells of a certain level, then the cell's right border will be taken
  ''' from the depth of the longest child branch of the top most (most left) cell on the left.
  ''' </summary>
  ''' <remarks></remarks>
  GetRightBorderFromLastLeftHeaderCell

  ''' <summary>
  ''' If some cell does not have cells of a certain level, then the cell's right border will be taken
  ''' from its parent cell (right border of left most child).
  ''' </summary>
  ''' <remarks></remarks>
  KeepRightBorder

#End Region

End Enum
End Namespace
