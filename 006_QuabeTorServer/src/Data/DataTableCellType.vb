Namespace Data
''' <summary>
''' Values come in three groups of three, each ordered data, total, subtotal. Top headers are 0 to
''' 2, left headers 3 to 5, body 6 to 8, and Filler is 9. Inserting a member shifts every later
''' number and breaks this grouping.
''' </summary>
Friend Enum DataTableCellType As Byte

#Region "Values"

  ''' <summary>
  ''' Header cell (top, non total), that shows a value (from the cube's data area), not an aggregate (total).
  ''' </summary>
  ''' <remarks></remarks>
  DataTopHeader

  ''' <summary>
  ''' Top header cell that shows a total.
  ''' </summary>
  ''' <remarks></remarks>
  TotalsTopHeader

  ''' <summary>
  ''' Top header cell that shows a subtotal.
  ''' </summary>
  ''' <remarks></remarks>
  SubTotalsTopHeader

  ''' <summary>
  ''' Header cell (left, non total), that shows a value (from the cube's data area), not an aggregate (total).
  ''' </summary>
  ''' <remarks></remarks>
  DataLeftHeader

  ''' <summary>
  ''' Total cell that is found at the left most (top most) header.
  ''' </summary>
  ''' <remarks></remarks>
  TotalsLeftHeader

  ''' <summary>
  ''' Top header cell that shows a subtotal.
  ''' </summary>
  ''' <remarks></remarks>
  SubTotalsLeftHeader

  ''' <summary>
  ''' Body cell, that shows a value (from the cube's data area), not an aggregate (total).
  ''' </summary>
  ''' <remarks></remarks>
  Data

  ''' <summary>
  ''' Total cell.
  ''' </summary>
  ''' <remarks></remarks>
  Total

  ''' <summary>
  ''' Subtotal cell.
  ''' </summary>
  ''' <remarks></remarks>
  SubTotal

  ''' <summary>
  ''' Filler cell - used to fill out table space.
  ''' </summary>
  ''' <remarks></remarks>
  Filler

#End Region

End Enum
End Namespace
