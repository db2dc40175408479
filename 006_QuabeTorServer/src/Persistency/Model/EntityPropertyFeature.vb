Namespace Persistency.Model
''' <summary>
''' Numbering starts at 1 (Byte.MinValue + 1), so InsertedOnly is 2, CascadedDeletion 3,
''' UserInvisibleInReferencePath 4 and InternalSecret 5. No member is 0, so an unset field matches
''' none of them. The values are sequential, not powers of two, so combining them with Or gives
''' another member's value instead of a set.
''' </summary>
Public Enum EntityPropertyFeature As Byte

#Region "Values"

  ''' <summary>
  ''' Indexed enitty property - usually used for querying or searching. A property containing an entity list is always indexed, because it
  ''' always holds a reference to the current entity instance.
  ''' </summary>
  ''' <remarks></remarks>
  Indexed = Byte.MinValue + 1

  ''' <summary>
  ''' Entity property will be marked as "Inserted only" (not updatable) after the holder entity (containing the property) was inserted or
  ''' marked as deleted.
  ''' </summary>
  ''' <remarks></remarks>
  InsertedOnly

  ''' <summary>
  ''' Child entites referenced thorugh this property will be marked as deleted if the current referencing property is set to null (Nothing)
  ''' or a new value is assigned.
  ''' </summary>
  ''' <remarks></remarks>
  CascadedDeletion

  ''' <summary>
  ''' When building the reference path to an entity from the root entity all reference members with this feature will be omitted.
  ''' </summary>
  ''' <remarks></remarks>
  UserInvisibleInReferencePath

  ''' <summary>
  ''' Entity property will not reflect any changes within the logs.
  ''' </summary>
  ''' <remarks></remarks>
  InternalSecret
#End Region

End Enum
End Namespace
