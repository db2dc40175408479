' Records one hop in a reference path: the entity holding the reference and either the property or
' the child list it goes through. Type tells which of the two is set.
Namespace Persistency
Friend Class EntityReferencePathStep
    ''' <summary>
    ''' Selects which of EntityProperty or ChildEntityList is meaningful; the other is Nothing.
    ''' </summary>
    Friend ReadOnly Property Type As EntityReferencePathStepType = EntityReferencePathStepType.EntityProperty
    Friend ReadOnly Property ReferencingEntity As Entity = Nothing
    Friend ReadOnly Property EntityProperty As EntityProperty = Nothing
    Friend ReadOnly Property ChildEntityList As ChildEntityList = Nothing

    ''' <summary>
    ''' Private, so steps come only from the two factories, each setting exactly one of the property
    ''' and list members.
    ''' </summary>
    Private Sub New(pType As EntityReferencePathStepType, pReferencingEntity As Entity, pEntityProperty As EntityProperty, pChildEntityList As ChildEntityList)
        Type = pType
        ReferencingEntity = pReferencingEntity
        EntityProperty = pEntityProperty
        ChildEntityList = pChildEntityList
    End Sub

    Friend Shared Function FromEntityProperty(pReferencingEntity As Entity, pEntityProperty As EntityProperty) As EntityReferencePathStep
        Return New EntityReferencePathStep(EntityReferencePathStepType.EntityProperty, pReferencingEntity, pEntityProperty, Nothing)
    End Function

    Friend Shared Function FromChildEntityList(pReferencingEntity As Entity, pChildEntityList As ChildEntityList) As EntityReferencePathStep
        Return New EntityReferencePathStep(EntityReferencePathStepType.ChildEntityList, pReferencingEntity, Nothing, pChildEntityList)
    End Function

End Class

End Namespace
