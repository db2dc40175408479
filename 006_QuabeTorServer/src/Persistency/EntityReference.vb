Imports QuabeTor.Server.Persistency.Model

Namespace Persistency

  ''' <summary>
  ''' Represents a reference from one <see cref="Entity"/> to another.
  ''' </summary>
  Friend Class EntityReference

#Region "Internal properties"

    ''' <summary>
    ''' Gets the <see cref="Entity"/> containing the reference.
    ''' </summary>
    ''' <value>
    ''' An <see cref="Entity"/> object.
    ''' </value>
    Friend ReadOnly Property ReferencingEntity As Entity = Nothing

    ''' <summary>
    ''' Gets the <see cref="Entity"/> referrenced by this object.
    ''' </summary>
    ''' <value>
    ''' An <see cref="Entity"/> object.
    ''' </value>
    Friend ReadOnly Property ReferencedEntity As Entity = Nothing

    ''' <summary>
    ''' Gets the <see cref="System.Type"/> of the <see cref="Entity"/> referenced by this object.
    ''' </summary>
    ''' <value>
    ''' A <see cref="System.Type"/> object.
    ''' </value>
    Friend ReadOnly Property ReferencedEntityType As Type
      Get
        ' Runtime type of the referenced instance, not the declared type of the holding property
        ' or list. Throws NullReferenceException while ReferencedEntity is Nothing.
        Return Me.ReferencedEntity.GetType
      End Get
    End Property

    ''' <summary>
    ''' Gets the <see cref="EntityReferenceType"/> dictating how the reference is kept in the <see cref="Entity"/> containing it.
    ''' </summary>
    ''' <value>
    ''' An <see cref="EntityReferenceType"/>.
    ''' </value>
    Friend ReadOnly Property ReferenceType As EntityReferenceType
      Get
        ' Decided from the referenced instance's runtime type on every read, so it is Root for any
        ' RootEntity subtype.
        If (TypeOf (Me.ReferencedEntity) Is RootEntity) Then
          Return EntityReferenceType.Root
        Else
          Return EntityReferenceType.Component
        End If
      End Get
    End Property

    ''' <summary>
    ''' Gets the <see cref="EntityReferenceContainerType"/> describing the way the reference is contained in parent <see cref="Entity"/>.
    ''' </summary>
    ''' <value>
    ''' An <see cref="EntityReferenceContainerType"/>.
    ''' </value>
    Friend ReadOnly Property ReferenceContainerType As EntityReferenceContainerType = EntityReferenceContainerType.EntityProperty

    ''' <summary>
    ''' Gets the <see cref="EntityProperty"/> hodling the referenced <see cref="Entity"/>, when the reference is held via a 
    ''' property.
    ''' </summary>
    ''' <value>
    ''' An <see cref="EntityProperty"/> which whom the referenced <see cref="Entity"/> is associated (<c>Nothing</c> if is not).
    ''' </value>
    Friend ReadOnly Property EntityProperty As EntityProperty = Nothing

    ''' <summary>
    ''' Gets the <see cref="ChildEntityList"/> holding the referenced <see cref="Entity"/>, when the reference is held via a
    ''' child <see cref="System.Collections.IList">list</see>.
    ''' </summary>
    ''' <value>
    ''' A <see cref="ChildEntityList"/> to which the referenced <see cref="Entity"/> is associated (<c>Nothing</c> if is not).
    ''' </value>
    Friend ReadOnly Property ChildEntityList As ChildEntityList = Nothing

    ''' <summary>
    ''' Indicates if removal of the <see cref="Entity"/> owning <see cref="Me.ReferencingEntity"/> is cascaded towards
    ''' the <see cref="Entity"/> referenced by <see cref="Me.ReferencedEntity"/>, via <see cref="Me.ChildEntityList"/>.
    ''' </summary>
    ''' <returns><c>True</c> if the <see cref="Me.ReferencedEntity"/> is kept inside
    ''' <see cref="Me.ReferencingEntity"/> via a <see cref="ChildEntityList"/> having <see cref="Me.ReferencedEntity"/> as a component entity and
    ''' which has the <see cref="ChildEntityListFeature.CascadedRemoval"/> feature on,
    ''' <c>False</c> otherwise.</returns>
    Friend ReadOnly Property CascadedRemoval As Boolean
      Get
        ' Only list-held references can cascade removal; property-held references always return
        ' False.
        If Not (Me.ReferenceContainerType = EntityReferenceContainerType.ChildEntityList) Then
          Return False
        Else
          Return Me.ChildEntityList.HasFeature(ChildEntityListFeature.CascadedRemoval)
        End If
      End Get
    End Property

    ''' <summary>
    ''' Indicates if the deletion of the <see cref="Entity"/> owning <see cref="Me.ReferencedEntity"/> is cascaded towards
    ''' the <see cref="Entity"/> referenced by <see cref="Me.ReferencedEntity"/>, via <see cref="Me.ChildEntityList"/>.
    ''' </summary>
    ''' <returns><c>True</c> if the <see cref="Me.ReferencedEntity"/> is kept inside
    ''' <see cref="Me.ReferencingEntity"/> via a <see cref="EntityProperty"/> or a <see cref="ChildEntityList"/> having <see cref="Me.ReferencedEntity"/> as a component entity and
    ''' which is the first step in <see cref="Path"/> and its <see cref="EntityProperty"/> or its <see cref="ChildEntityList"/> has the <see cref="EntityPropertyFeature.CascadedDeletion"/>
    ''' or <see cref="ChildEntityListFeature.CascadedDeletion"/> feature on,
    ''' <c>False</c> otherwise.</returns>
    Friend ReadOnly Property CascadedDeletion As Boolean
      Get
        ' Only the first path step decides, and its referencing entity must be of a root entity
        ' type. It goes by the step type, not ReferenceContainerType, so a property-held reference
        ' can cascade deletion while never cascading removal. Path must be set and hold at least
        ' one step, or First throws.
        Dim firstStep As EntityReferencePathStep = Me.Path.Steps.First()
        If (firstStep.Type = EntityReferencePathStepType.EntityProperty AndAlso EntityModel.IsRootEntityType(firstStep.ReferencingEntity.GetType) AndAlso firstStep.EntityProperty.HasFeature(EntityPropertyFeature.CascadedDeletion)) Then
          Return True
        ElseIf (firstStep.Type = EntityReferencePathStepType.ChildEntityList AndAlso EntityModel.IsRootEntityType(firstStep.ReferencingEntity.GetType) AndAlso firstStep.ChildEntityList.HasFeature(ChildEntityListFeature.CascadedDeletion)) Then
          Return True
        Else
          Return False
        End If
      End Get
    End Property

    ''' <summary>
    ''' Gets the <see cref="EntityReferencePath"/> representing the path to the <see cref="Me.ReferencedEntity"/> from
    ''' the <see cref="Me.ReferencingEntity"/>.
    ''' </summary>
    ''' <value>
    ''' A <see cref="EntityReferencePath"/>.
    ''' </value>
    Friend ReadOnly Property Path As EntityReferencePath = Nothing

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Creates a reference to the given <c><paramref name="pReferencedEntity"/></c> contained in the given <c><paramref name="pReferencingEntity"/></c> by the given <c><paramref name="pEntityProperty"/></c>.
    ''' </summary>
    ''' <param name="pReferencingEntity">The <see cref="Entity"/> containing the reference.</param>
    ''' <param name="pReferencedEntity">The <see cref="Entity"/> referenced.</param>
    ''' <param name="pEntityProperty">The <see cref="EntityProperty"/> in <c><paramref name="pReferencingEntity"/></c> holding <see cref="Me.ReferencedEntity"/>.</param>
    ''' <param name="pPath">The <see cref="EntityReferencePath"/> representing the path to the <c><paramref name="pReferencedEntity"/></c> from
    ''' the <c><paramref name="pReferencingEntity"/></c>.</param>
    Friend Sub New(pReferencingEntity As Entity, pReferencedEntity As Entity, pEntityProperty As EntityProperty, pPath As EntityReferencePath)

      Me.ReferencingEntity = pReferencingEntity
      Me.ReferencedEntity = pReferencedEntity

      ' Exactly one of EntityProperty and ChildEntityList is set, and ReferenceContainerType tells
      ' the remove and replace methods which one to use. Passing a literal Nothing as the third
      ' argument is ambiguous between the two constructors.
      Me.ReferenceContainerType = EntityReferenceContainerType.EntityProperty
      Me.EntityProperty = pEntityProperty
      Me.ChildEntityList = Nothing

      Me.Path = pPath

    End Sub

    ''' <summary>
    ''' Creates a reference to the given <c><paramref name="pReferencedEntity"/></c> contained in the given <c><paramref name="pReferencingEntity"/></c> by the given <c><paramref name="pChildEntityList"/></c>.
    ''' </summary>
    ''' <param name="pReferencingEntity">The <see cref="Entity"/> containing the reference.</param>
    ''' <param name="pReferencedEntity">The <see cref="Entity"/> referenced.</param>
    ''' <param name="pChildEntityList">The <see cref="ChildEntityList"/> in <c><paramref name="pReferencingEntity"/></c> holding <see cref="Me.ReferencedEntity"/>.</param>
    ''' <param name="pPath">The <see cref="EntityReferencePath"/> representing the path to the <c><paramref name="pReferencedEntity"/></c> from
    ''' the <c><paramref name="pReferencingEntity"/></c>.</param>
    Friend Sub New(pReferencingEntity As Entity, pReferencedEntity As Entity, pChildEntityList As ChildEntityList, pPath As EntityReferencePath)

      Me.ReferencingEntity = pReferencingEntity
      Me.ReferencedEntity = pReferencedEntity

      Me.ReferenceContainerType = EntityReferenceContainerType.ChildEntityList
      Me.EntityProperty = Nothing
      Me.ChildEntityList = pChildEntityList

      Me.Path = pPath

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Remove the reference to <see cref="Me.ReferencedEntity"/> in <see cref="Me.ReferencingEntity"/>.
    ''' </summary>
    Friend Sub RemoveReferencedEntity()

      ' Only the container changes. ReferencedEntity and Path on this object still describe the
      ' removed entity, so reading them afterwards reports the old entity.
      Select Case Me.ReferenceContainerType

        Case EntityReferenceContainerType.EntityProperty
          Me.EntityProperty.Value = Nothing

        Case EntityReferenceContainerType.ChildEntityList
          Me.ChildEntityList.Entities.Remove(Me.ReferencedEntity)

      End Select

    End Sub

    ''' <summary>
    ''' Replaces the reference to <see cref="Me.ReferencedEntity"/> in <see cref="Me.ReferencingEntity"/>by a reference to the
    ''' <c><paramref name="pNewReferencedEntity"/></c>.
    ''' </summary>
    ''' <param name="pNewReferencedEntity">The <see cref="Entity"/> to reference.</param>
    Friend Sub ReplaceReferencedEntity(pNewReferencedEntity As Entity)

      ' ReferencedEntity is read-only and keeps the old entity after replacement. The list-held
      ' case locates the old entry through it.
      Select Case Me.ReferenceContainerType

        Case EntityReferenceContainerType.EntityProperty
          Me.EntityProperty.Value = pNewReferencedEntity

        Case EntityReferenceContainerType.ChildEntityList
          Me.ChildEntityList.Entities.Replace(Me.ReferencedEntity, pNewReferencedEntity)

      End Select


    End Sub

#End Region

  End Class

End Namespace
