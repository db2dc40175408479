Namespace Data
''' <summary>
''' None is 0, so unset means unsorted. EntityQuerySortOrder has no None, so Ascending is 0 there
''' but 1 here.
''' </summary>
Friend Enum SortOrder As Byte

#Region "Values"

  ''' <summary>
  ''' No sorting (default order) sorting.
  ''' </summary>
  ''' <remarks></remarks>
  None

  ''' <summary>
  ''' Ascending order sorting.
  ''' </summary>
  ''' <remarks></remarks>
  Ascending

  ''' <summary>
  ''' Descending order sorting.
  ''' </summary>
  ''' <remarks></remarks>
  Descending

#End Region

End Enum
End Namespace
