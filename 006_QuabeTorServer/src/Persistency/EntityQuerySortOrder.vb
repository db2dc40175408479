Namespace Persistency

  ''' <summary>
  ''' Enumeration of all sort orders.
  ''' </summary>
  Friend Enum EntityQuerySortOrder As Byte
    ''' <summary>
    ''' Ascending is 0, so a zeroed or unset value sorts ascending.
    ''' </summary>
    Ascending = 0
    Descending = 1
  End Enum

End Namespace
