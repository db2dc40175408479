Namespace Data
''' <summary>
''' Values run 0 to 3 in the order listed. Filler is 3 here but 9 in DataTableCellType, and the two
''' types do not convert by name.
''' </summary>
Friend Enum DataTableCellCategory As Byte

#Region "Values"

  ''' <summary>
  ''' Cell that represents the top most header.
  ''' </summary>
  ''' <remarks></remarks>
  TopHeader

  ''' <summary>
  ''' Cell that represents the left most header.
  ''' </summary>
  ''' <remarks></remarks>
  LeftHeader

  ''' <summary>
  ''' Body cell.
  ''' </summary>
  ''' <remarks></remarks>
  Body

  ''' <summary>
  ''' Filler cell - used to fill out table space.
  ''' </summary>
  ''' <remarks></remarks>
  Filler

#End Region

End Enum
End Namespace
