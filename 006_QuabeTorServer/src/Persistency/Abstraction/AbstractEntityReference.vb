#Region "Imports directives"
#End Region

Namespace Persistency.Abstraction
  ''' <summary>
  ''' Represents a reference from one Entity to another.
  ''' </summary>
  Friend Class AbstractEntityReference
    ''' <summary>
    ''' ReferenceContainerType says which container is set: EntityProperty here, ChildEntityList in
    ''' the other constructor. The unused one is always Nothing.
    ''' </summary>
    Friend Sub New(pReferencingEntity As AbstractEntity, pReferencedEntity As AbstractEntity, pEntityProperty As AbstractEntityProperty)
      ReferencingEntity = pReferencingEntity
      ReferencedEntity = pReferencedEntity
      ReferenceContainerType = AbstractEntityReferenceContainerType.EntityProperty
      EntityProperty = pEntityProperty
      ChildEntityList = Nothing
    End Sub

    ''' <summary>
    ''' ReferencingEntity is the entity whose child list holds the entry; for references gathered
    ''' inside a component entity, it is the component, not the outer entity.
    ''' </summary>
    Friend Sub New(pReferencingEntity As AbstractEntity, pReferencedEntity As AbstractEntity, pChildEntityList As ChildAbstractEntityList)
      ReferencingEntity = pReferencingEntity
      ReferencedEntity = pReferencedEntity
      ReferenceContainerType = AbstractEntityReferenceContainerType.ChildEntityList
      EntityProperty = Nothing
      ChildEntityList = pChildEntityList
    End Sub


    ''' <summary>
    ''' The referencing Entity.
    ''' </summary>
    Friend ReadOnly Property ReferencingEntity As AbstractEntity = Nothing

    ''' <summary>
    ''' The referenced Entity.
    ''' </summary>
    Friend ReadOnly Property ReferencedEntity As AbstractEntity = Nothing

    ''' <summary>
    ''' The type of object that contains the reference.
    ''' </summary>
    Friend ReadOnly Property ReferenceContainerType As AbstractEntityReferenceContainerType = AbstractEntityReferenceContainerType.EntityProperty

    ''' <summary>
    ''' The entity property that contains the reference.
    ''' </summary>
    Friend ReadOnly Property EntityProperty As AbstractEntityProperty = Nothing

    ''' <summary>
    ''' The child entity list that contains the reference.
    ''' </summary>
    Friend ReadOnly Property ChildEntityList As ChildAbstractEntityList = Nothing

  End Class

End Namespace
