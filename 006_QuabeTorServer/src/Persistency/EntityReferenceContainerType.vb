' Reference container kinds in one Byte, EntityProperty 0 and ChildEntityList 1, in the same order
' as the abstract set.
Namespace Persistency
Friend Enum EntityReferenceContainerType As Byte

#Region "Values"

  EntityProperty

  ChildEntityList

#End Region

End Enum
End Namespace
