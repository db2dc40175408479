' Two kinds of reference container in one Byte: EntityProperty is 0, ChildEntityList 1.
Namespace Persistency.Abstraction
Friend Enum AbstractEntityReferenceContainerType As Byte

#Region "Values"

  EntityProperty

  ChildEntityList

#End Region

End Enum
End Namespace
