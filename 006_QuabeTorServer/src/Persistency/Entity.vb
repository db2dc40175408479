' Models the common behaviour of a persisted domain entity: identity, metadata, validation,
' reference discovery, equality, duplication and delegation to the repository. Properties and
' child entity lists are reached by name through the entity definition from EntityModel, and most
' other members build on those lookups. GetReferences walks the graph recursively through
' component references only, recording a path for each reference found. Validation, component
' listing, reference replacement and notification building all rely on that walk. Duplication runs
' through GetDuplication and TransferContentFrom, where the chosen method decides whether Id and
' Version are kept and whether referenced root entities are shared or duplicated.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Runtime

Namespace Persistency

  ''' <exclude />
  Friend MustInherit Class Entity

    ''' <summary>
    ''' Every new instance starts with a fresh Guid, so two newly created entities never share an Id
    ''' until one is overwritten through the property setter.
    ''' </summary>
    Protected Sub New()
      Id = Guid.NewGuid
    End Sub

    Private _Id As Guid

#Region "Metadata"

    ''' <summary>
    ''' Gets the type name of the entity instance.
    ''' </summary>
    ''' <remarks></remarks>
    Friend ReadOnly Property TypeName As String
      Get
        Return Me.GetType.Name
      End Get
    End Property

    ''' <summary>
    ''' Gets the entity definition associated to the current instance of the entity.
    ''' </summary>
    ''' <remarks>Use this property to get entity model details, like child entity lists, property features, ...</remarks>
    Friend ReadOnly Property Definition As EntityDefinition
      Get
        Return EntityModel.GetEntityDefinition(Me)
      End Get
    End Property

#End Region

#Region "Properties"

    ''' <summary>
    ''' Marked as an entity property, Id appears in GetProperties like any other property, which is
    ''' why equality and Copy have to exclude it by name.
    ''' </summary>
    <EntityProperty()>
    Friend Property Id As Guid
      Get
        Return _Id
      End Get
      Set(value As Guid)
        _Id = value
      End Set
    End Property

    ''' <summary>
    ''' DirectCast throws InvalidCastException when the instance is not of type T; there is no
    ''' conversion.
    ''' </summary>
    Friend Function CastAs(Of T As Entity)() As T
      Return DirectCast(Me, T)
    End Function

#End Region

#Region "Validation"

    ''' <summary>
    ''' Validates the entity data that have been entered in the edition UI. The validation includes checks within the entity (including child entities and component entities) and based on the application model.
    ''' </summary>
    Friend Overridable Function Validate() As EntityValidationResult
      Dim lResult As EntityValidationResult
      Dim lValidationMessage As EntityValidationMessage

      lResult = New EntityValidationResult(Me, {})

      ' When the edition does not support this entity, the result holds only that one message and
      ' no entity or component checks run.
      If Not EditionSupporter.SupportsEntity(Me) Then
        lValidationMessage = Me.CreateEditionDoesNotSupportEntityValidationMessage()
        lResult.AddValidationMessage(lValidationMessage)
        Return lResult
      End If

      ' Messages from this entity and from every component at any depth go into the same result.
      ' Each component gets CollectValidationMessages rather than Validate, so the edition check
      ' is not repeated for it.
      Me.CollectValidationMessages(lResult)
      For Each lEntityReference In Me.GetReferences()
        If lEntityReference.ReferenceType = EntityReferenceType.Component AndAlso lEntityReference.ReferencedEntity IsNot Nothing Then
          lEntityReference.ReferencedEntity.CollectValidationMessages(lResult)
        End If
      Next

      Return lResult

    End Function

    ''' <summary>
    ''' Override point for entity-specific checks; the base adds nothing.
    ''' </summary>
    Protected Overridable Sub CollectValidationMessages(pResult As EntityValidationResult)
    End Sub

    Protected Function CreateEditionDoesNotSupportEntityValidationMessage() As EntityValidationMessage
      Return New EntityValidationMessage(Me, New LocalizableString("[@Core.Entity.ValidationMessage.EditionDoesNotSupportEntity@]"))
    End Function

    Protected Function CreatePropertyCannotBeEmptyValidationMessage(pPropertyName As String) As EntityValidationMessage
      Return New EntityValidationMessage(Me, New LocalizableString("[@Core.Entity.ValidationMessage.PropertyCannotBeEmpty@]", LocalizationSupporter.GetEntityPropertyCaption(Me.GetType, pPropertyName)))
    End Function

    Protected Function CreatePropertyMustHaveCorrectFormatValidationMessage(pPropertyName As String) As EntityValidationMessage
      Return New EntityValidationMessage(Me, New LocalizableString("[@Core.Entity.ValidationMessage.PropertyMustHaveCorrectFormat@]", LocalizationSupporter.GetEntityPropertyCaption(Me.GetType, pPropertyName)))
    End Function

#End Region

#Region "Caption"

    ''' <summary>
    ''' Gets the caption of the entity instance which may be displayed in the UI.
    ''' </summary>
    Friend Overridable Function GetCaption() As LocalizableString
      Return LocalizationSupporter.GetEntityTypeSingularName(Me.GetType)
    End Function

#End Region

#Region "References"

    Friend Function GetReferences() As IEnumerable(Of EntityReference)
      Dim lResult As List(Of EntityReference)

      lResult = New List(Of EntityReference)
      ' The walk starts with an empty step list, so each recorded path starts at this entity.
      CollectReferences(Me, lResult, New List(Of EntityReferencePathStep))

      Return lResult
    End Function

    Friend Function GetReferences(pReferenceType As EntityReferenceType) As IEnumerable(Of EntityReference)
      Dim lResult As List(Of EntityReference)

      lResult = New List(Of EntityReference)
      For Each lEntityReference In Me.GetReferences
        If lEntityReference.ReferenceType = pReferenceType Then
          lResult.Add(lEntityReference)
        End If
      Next

      Return lResult
    End Function

    Friend Function GetReferences(pEntity As Entity) As IEnumerable(Of EntityReference)
      Dim lResult As List(Of EntityReference)

      lResult = New List(Of EntityReference)
      For Each lEntityReference In Me.GetReferences
        ' Matching is by Id and type name rather than by instance, so a clone carrying the same Id
        ' also matches. For example, a component with Id X and a clone of it with Id X both match
        ' a query for either one.
        If lEntityReference.ReferencedEntity.Id = pEntity.Id AndAlso lEntityReference.ReferencedEntity.TypeName = pEntity.TypeName Then
          lResult.Add(lEntityReference)
        End If
      Next

      Return lResult
    End Function

    Friend Sub ReplaceReferences(pReferencedEntity As Entity, pNewReferencedEntity As Entity)
      For Each lEntityReference As EntityReference In Me.GetReferences(pReferencedEntity)
        ' The EntityProperty or ChildEntityList held by each reference belongs to the entity that
        ' owns it, so replacements also happen inside nested components.
        Select Case lEntityReference.ReferenceContainerType
          Case EntityReferenceContainerType.EntityProperty
            lEntityReference.EntityProperty.Value = pNewReferencedEntity
          Case EntityReferenceContainerType.ChildEntityList
            lEntityReference.ChildEntityList.Entities.Replace(pReferencedEntity, pNewReferencedEntity)
        End Select
      Next
    End Sub

    ''' <summary>
    ''' Records one reference for each non-null reference property value and each non-null child
    ''' list item, and recurses only into component targets. Root targets are recorded but not
    ''' traversed.
    ''' </summary>
    Private Shared Sub CollectReferences(pEntity As Entity, pReferences As List(Of EntityReference), pSteps As List(Of EntityReferencePathStep))
      Dim lSteps As List(Of EntityReferencePathStep)
      Dim lPath As EntityReferencePath

      'First, get a copy of the current steps
      lSteps = pSteps.ToList

      ' lSteps is a copy, so the push and pop below never change the caller's list. Example: A has
      ' component property P holding B, and B has list L holding C. The walk records A→B with path
      ' [P], then B→C with path [P, L].
      For Each lEntityProperty In pEntity.GetProperties
        If lEntityProperty.Definition.IsReference AndAlso lEntityProperty.Value IsNot Nothing Then
          lSteps.Add(EntityReferencePathStep.FromEntityProperty(pEntity, lEntityProperty))
          lPath = EntityReferencePath.FromSteps(lEntityProperty.Value, lSteps)
          pReferences.Add(New EntityReference(pEntity, lEntityProperty.Value, lEntityProperty, lPath))
          If lEntityProperty.Definition.ReferenceType = EntityReferenceType.Component Then CollectReferences(lEntityProperty.Value, pReferences, lSteps)
          ' Pops the step pushed for this property, so the next sibling starts from the same
          ' prefix.
          lSteps.RemoveAt(lSteps.Count - 1)
        End If
      Next

      For Each lChildEntityList In pEntity.GetChildEntityLists()
        ' The list step is pushed once for all its items and popped after the loop.
        lSteps.Add(EntityReferencePathStep.FromChildEntityList(pEntity, lChildEntityList))
        For Each lChildEntity In lChildEntityList.Entities
          If lChildEntity IsNot Nothing Then
            lPath = EntityReferencePath.FromSteps(lChildEntity, lSteps)
            pReferences.Add(New EntityReference(pEntity, lChildEntity, lChildEntityList, lPath))
            If lChildEntityList.Definition.ReferenceType = EntityReferenceType.Component Then CollectReferences(lChildEntity, pReferences, lSteps)
          End If
        Next
        lSteps.RemoveAt(lSteps.Count - 1)
      Next


    End Sub

    Friend Function GetReferencePath(pEntity As ComponentEntity) As EntityReferencePath
      Dim lReferences As IEnumerable(Of EntityReference)

      lReferences = Me.GetReferences(pEntity)
      ' Returns Nothing when the component is not reachable from this entity; otherwise it returns
      ' the path of the first match in traversal order.
      If lReferences.Count = 0 Then Return Nothing
      Return lReferences.First.Path

    End Function

#End Region

#Region "Components"

    Friend Function GetComponents() As IEntityList
      Dim lResult As EntityList(Of ComponentEntity)

      lResult = New EntityList(Of ComponentEntity)
      ' Because the walk descends through components, this returns nested components at every
      ' depth, in traversal order.
      For Each lEntityReference As EntityReference In Me.GetReferences(EntityReferenceType.Component)
        lResult.Add(lEntityReference.ReferencedEntity)
      Next

      Return lResult
    End Function

    Friend Function GetComponentsAndSelf() As IEntityList
      Dim lResult As EntityList(Of Entity)

      lResult = New EntityList(Of Entity)
      ' The entity itself is always the first item, followed by its components.
      lResult.Add(Me)
      lResult.AddRange(Me.GetComponents())

      Return lResult

    End Function

#End Region

#Region "Duplication"

    Private Enum EntityDuplicationMethod As Byte
      Copy = 0
      Clone = 1
      DeepClone = 2
    End Enum

    Friend Function IsEqualTo(pEntity As Entity) As Boolean
      Return AreEntitiesEqual(Me, pEntity)
    End Function

    Friend Shared Function AreEntitiesEqual(pEntity1 As Entity, pEntity2 As Entity) As Boolean
      Dim lChildEntityList2 As ChildEntityList = Nothing

      ' Two Nothing values are equal; exactly one Nothing is unequal.
      If pEntity1 Is Nothing AndAlso pEntity2 Is Nothing Then Return True
      If pEntity1 Is Nothing AndAlso pEntity2 IsNot Nothing Then Return False
      If pEntity1 IsNot Nothing AndAlso pEntity2 Is Nothing Then Return False
      ' Exact runtime types must match, so an instance of a subclass never equals one of its base
      ' class.
      If Not pEntity1.GetType Is pEntity2.GetType Then Return False
      For Each lProperty In pEntity1.GetProperties
        ' Id and Version are ignored, so a copy with a new Id but identical content compares equal
        ' to its source.
        If lProperty.Name <> "Id" AndAlso lProperty.Name <> "Version" Then
          If Not lProperty.IsEqualTo(pEntity2.GetProperty(lProperty.Name)) Then Return False
        End If
      Next

      For Each lChildEntityList1 In pEntity1.GetChildEntityLists
        lChildEntityList2 = pEntity2.GetChildEntityList(lChildEntityList1.Name)
        If lChildEntityList1.Entities.Count <> lChildEntityList2.Entities.Count Then Return False
        For i = 0 To lChildEntityList1.Entities.Count - 1
          ' Lists are compared position by position. Component items are compared structurally by
          ' recursion, while other items only need equal Ids.
          Select Case lChildEntityList1.Definition.ReferenceType
            Case EntityReferenceType.Component
              If Not AreEntitiesEqual(lChildEntityList1.Entities(i), lChildEntityList2.Entities(i)) Then Return False
            Case Else
              If lChildEntityList1.Entities(i).Id <> lChildEntityList2.Entities(i).Id Then Return False
          End Select
        Next
      Next

      Return True

    End Function

    Friend Function GetClone() As Entity
      Return GetDuplication(EntityDuplicationMethod.Clone)
    End Function

    Friend Function GetDeepClone(Optional pCache As Dictionary(Of Guid, RootEntity) = Nothing) As Entity
      ' A cache is created only at the top of a deep clone and then passed down unchanged, so
      ' every nested call shares it.
      If pCache Is Nothing Then pCache = New Dictionary(Of Guid, RootEntity)
      Return GetDuplication(EntityDuplicationMethod.DeepClone, pCache)
    End Function

    Friend Function GetCopy() As Entity
      Return GetDuplication(EntityDuplicationMethod.Copy)
    End Function

    Private Function GetDuplication(pMethod As EntityDuplicationMethod, Optional pCache As Dictionary(Of Guid, RootEntity) = Nothing) As Entity
      Dim lResult As Entity = Nothing


      ' Copy and Clone reject a cache, because only DeepClone duplicates root entities and needs
      ' to track them.
      If pCache IsNot Nothing AndAlso pMethod <> EntityDuplicationMethod.DeepClone Then Throw New Exception("A cache can only be used when deep-cloning entities.")

      ' During a deep clone, each root Id is duplicated once. A second reference to the same root
      ' gets the same duplicate.
      If pCache IsNot Nothing AndAlso TypeOf Me Is RootEntity Then
        If pCache.ContainsKey(Me.Id) Then
          lResult = pCache(Me.Id)
          Return lResult
        End If
        lResult = EntityModel.CreateEntity(Me.GetType)
        ' The duplicate is cached before its content is transferred. A cycle leading back to this
        ' root therefore gets the instance that is still being filled instead of recursing
        ' forever.
        pCache.Add(Me.Id, lResult)
      End If

      If lResult Is Nothing Then
        lResult = EntityModel.CreateEntity(Me.GetType)
      End If

      ' Non-root entities and duplication without a cache always get a fresh instance here.
      lResult.TransferContentFrom(Me, pMethod, pCache)
      Return lResult

    End Function

    Friend Sub CopyFrom(pEntity As Entity)
      Me.TransferContentFrom(pEntity, EntityDuplicationMethod.Copy)
    End Sub

    Friend Sub CloneFrom(pEntity As Entity)
      Me.TransferContentFrom(pEntity, EntityDuplicationMethod.Clone)
    End Sub

    Private Sub TransferContentFrom(pEntity As Entity, pMethod As EntityDuplicationMethod, Optional pCache As Dictionary(Of Guid, RootEntity) = Nothing)
      Dim lChildEntityList2 As ChildEntityList = Nothing

      ' Transferring an entity into itself does nothing, so a list is never cleared and then
      ' refilled from itself.
      If pEntity IsNot Me Then
        For Each lProperty In pEntity.GetProperties

          ' Copy keeps the target's own Id and Version. Clone and DeepClone overwrite them, so the
          ' result shares the source's identity.
          If pMethod <> EntityDuplicationMethod.Copy OrElse (lProperty.Name <> "Id" AndAlso lProperty.Name <> "Version") Then
            If lProperty.Value Is Nothing Then
              Me.SetPropertyValue(lProperty.Name, Nothing)
            ElseIf lProperty.Definition.IsReference AndAlso lProperty.Definition.ReferenceType = EntityReferenceType.Component Then
              ' Components are always duplicated with the same method, so they are never shared
              ' between source and target.
              Me.SetPropertyValue(lProperty.Name, DirectCast(lProperty.Value, Entity).GetDuplication(pMethod, pCache))
            ElseIf lProperty.Definition.IsReference AndAlso lProperty.Definition.ReferenceType = EntityReferenceType.Root AndAlso pMethod = EntityDuplicationMethod.DeepClone Then
              ' Root references are duplicated only in a deep clone; Copy and Clone share the same
              ' referenced instance.
              Me.SetPropertyValue(lProperty.Name, DirectCast(lProperty.Value, Entity).GetDuplication(pMethod, pCache))
            Else
              Me.SetPropertyValue(lProperty.Name, lProperty.Value)
            End If
          End If
        Next

        For Each lChildEntityList1 In pEntity.GetChildEntityLists
          lChildEntityList2 = Me.GetChildEntityList(lChildEntityList1.Name)
          ' The target list is emptied first, so its previous content never mixes with the
          ' transferred items.
          lChildEntityList2.Entities.Clear()
          Select Case lChildEntityList1.Definition.ReferenceType
            Case EntityReferenceType.Root
              For Each lChildEntity In lChildEntityList1.Entities
                If pMethod = EntityDuplicationMethod.DeepClone Then
                  lChildEntityList2.Entities.Add(lChildEntity.GetDuplication(pMethod, pCache))
                Else
                  lChildEntityList2.Entities.Add(lChildEntity)
                End If
              Next
            Case EntityReferenceType.Component
              For Each lChildEntity In lChildEntityList1.Entities
                If lChildEntity Is Nothing Then
                  ' Null slots are kept so item positions match the source, which matters because
                  ' equality compares lists by index.
                  lChildEntityList2.Entities.Add(Nothing)
                Else
                  lChildEntityList2.Entities.Add(lChildEntity.GetDuplication(pMethod, pCache))
                End If
              Next
          End Select
        Next
      End If

    End Sub

#End Region

#Region "Persistency"

    Friend Function Persist() As RepositoryOperationResult
      ' Both persistence calls hand the whole entity to the repository held by RuntimeContext and
      ' return its result unchanged.
      Return RuntimeContext.Repository.PersistEntity(Me)
    End Function

    Friend Function Delete() As RepositoryOperationResult
      Return RuntimeContext.Repository.DeleteEntity(Me)
    End Function

    ''' <summary>
    ''' Hook with no base behaviour; it receives the entity passed in by whatever performs the
    ''' update.
    ''' </summary>
    Friend Overridable Sub OnUpdating(pCurrentEntity As Entity)
      'Do nothing
    End Sub

    Friend Shared Function CreateValidationFailedNotification(pResult As EntityValidationResult) As Notification
      Dim lResult As Notification = Nothing
      Dim lPath As EntityReferencePath = Nothing

      ' The single parameter is the singular type name of the validated entity. Its own messages
      ' become top-level items.
      lResult = New Notification(Notification.NotificationType.Warning, "Core.Entity.Notification.EntityValidationFailed", {LocalizationSupporter.GetEntityTypeSingularName(pResult.ValidatedEntity.GetType)}, String.Empty, String.Empty)

      With pResult.GetHierarchy
        For Each lItem In .ValidatedEntityItem.Messages
          lResult.Items.Add(New NotificationItem(lItem))
        Next

        For Each lEntityItem In .ComponentEntityItems
          lPath = pResult.ValidatedEntity.GetReferencePath(lEntityItem.Entity)
          ' Each component with messages gets its own category, captioned by its full path from
          ' the validated entity. The component is passed to the caption only when the last step
          ' is a child list, where a property name alone would not identify it.
          lResult.Categories.Add(New NotificationCategory(lPath.GetCaption(EntityReferencePath.EntityReferencePathCaptionType.FullPath, pResult.ValidatedEntity, If(lPath.Steps.Last.Type = EntityReferencePathStepType.ChildEntityList, lEntityItem.Entity, Nothing))))
          For Each lItem In lEntityItem.Messages
            ' Items go into the category just added above.
            lResult.Categories.Last.Items.Add(New NotificationItem(lItem))
          Next
        Next
      End With

      Return lResult

    End Function

#End Region

#Region "Properties"

    Friend Function GetProperty(pName As String) As EntityProperty
      Dim lDefinition As EntityDefinition

      lDefinition = EntityModel.GetEntityDefinition(Me)
      ' A new EntityProperty wrapper is built on every call, with the property definition looked
      ' up by name from this entity's definition.
      Return New EntityProperty(lDefinition(pName), Me)

    End Function

    Friend Function GetProperties() As IEnumerable(Of EntityProperty)
      Dim lResult As List(Of EntityProperty)
      Dim lDefinition As EntityDefinition

      lResult = New List(Of EntityProperty)

      lDefinition = EntityModel.GetEntityDefinition(Me)
      For Each lPropertyDefinition In lDefinition.PropertyDefinitions
        lResult.Add(New EntityProperty(lPropertyDefinition, Me))
      Next

      Return lResult

    End Function

    ''' <summary>
    ''' Every write, including the ones made during duplication, goes through a freshly built
    ''' EntityProperty.
    ''' </summary>
    Friend Sub SetPropertyValue(pName As String, pValue As Object)

      Me.GetProperty(pName).Value = pValue

    End Sub

#End Region

#Region "ChildEntityLists"

    Friend Function GetChildEntityList(pName As String) As ChildEntityList
      Dim lDefinition As EntityDefinition

      lDefinition = EntityModel.GetEntityDefinition(Me)
      ' As with properties, each call builds a new ChildEntityList over this entity from the named
      ' list definition.
      Return New ChildEntityList(lDefinition.ChildEntityListDefinition(pName), Me)

    End Function

    Friend Function GetChildEntityLists() As IEnumerable(Of ChildEntityList)
      Dim lResult As List(Of ChildEntityList)
      Dim lDefinition As EntityDefinition

      lResult = New List(Of ChildEntityList)

      lDefinition = EntityModel.GetEntityDefinition(Me)
      For Each lChildEntityListDefinition In lDefinition.ChildEntityListDefinitions
        lResult.Add(New ChildEntityList(lChildEntityListDefinition, Me))
      Next

      Return lResult

    End Function

#End Region

  End Class

End Namespace
