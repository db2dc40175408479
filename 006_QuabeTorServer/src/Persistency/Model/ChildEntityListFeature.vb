Namespace Persistency.Model
Public Enum ChildEntityListFeature As Byte

#Region "Values"

  ''' <summary>
  ''' Indexed is 0 here, while EntityPropertyFeature.Indexed is 1, so the two cannot be compared by
  ''' number.
  ''' </summary>
  Indexed

  ''' <summary>
  ''' Entities will be removed from the list if the reference (null or other entity) to the parent entity was removed.
  ''' </summary>
  ''' <remarks></remarks>
  CascadedRemoval

  ''' <summary>
  ''' Entities will be marked as deleted (through the "Deleted" property) if the reference (null or other entity) to the
  ''' parent entity was removed.
  ''' </summary>
  ''' <remarks></remarks>
  CascadedDeletion

  ''' <summary>
  ''' The list is read only for the user.
  ''' </summary>
  [ReadOnly]

#End Region

End Enum
End Namespace
