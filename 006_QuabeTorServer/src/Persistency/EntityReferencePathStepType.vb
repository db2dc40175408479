' Kinds of step in a reference path, in one Byte: through an entity property (0) or a child entity
' list (1).
Namespace Persistency
Friend Enum EntityReferencePathStepType As Byte

#Region "Values"

  EntityProperty

  ChildEntityList

#End Region

End Enum
End Namespace
