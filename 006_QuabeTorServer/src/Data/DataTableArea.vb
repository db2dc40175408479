Namespace Data
''' <summary>
''' Header is 0, so an area left unset reads as Header.
''' </summary>
Friend Enum DataTableArea As Byte

#Region "Values"

  ''' <summary>
  ''' Area that shows header cells.
  ''' </summary>
  ''' <remarks></remarks>
  Header

  ''' <summary>
  ''' Area that shows body cells.
  ''' </summary>
  ''' <remarks></remarks>
  Body

#End Region

End Enum
End Namespace
