Namespace Persistency.Querying
''' <summary>
''' There is no None member: Ascending is 0 and the default, unlike Data.SortOrder.
''' </summary>
Friend Enum EntityQuerySortOrder As Byte

#Region "Values"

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
