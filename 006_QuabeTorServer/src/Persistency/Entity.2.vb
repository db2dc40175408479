' Collects the messages produced when an entity tree is validated, and regroups them for
' reporting. EntityValidationResult holds the validated entity and a flat list of messages. Each
' message pairs an entity with localizable text. GetHierarchy passes the result to
' EntityValidationResultHierarchy.FromResult. That method groups the messages by entity through
' GetValidationMessagesByEntity. It then splits them into one item for the validated entity and
' one item for each other entity. GetNotification passes the whole result to
' Entity.CreateValidationFailedNotification.
Imports QuabeTor.Server.Data

Namespace Persistency

#Region "Instance - Methods - Validation"

  ''' <summary>
  ''' Contains one validation message of the validation of an entity hierarchy tree.
  ''' </summary>
  Friend Class EntityValidationMessage
    Friend Sub New(pEntity As Entity, pContent As QuabeTor.Server.Localization.LocalizableString)
      _Entity = pEntity
      _Content = pContent
    End Sub

    Private _Entity As Entity = Nothing
    Friend ReadOnly Property Entity As Entity
      Get
        Return _Entity
      End Get
    End Property

    Private _Content As QuabeTor.Server.Localization.LocalizableString = Nothing
    Friend ReadOnly Property Content As QuabeTor.Server.Localization.LocalizableString
      Get
        Return _Content
      End Get
    End Property
  End Class

  ''' <summary>
  '''  Contains all validation messages of the validation of an entity hierarchy tree.
  ''' </summary>
  Friend Class EntityValidationResult

#Region "Construction and Destruction"
    ''' <summary>
    ''' With the ParamArray, callers may pass no messages at all. The message list already exists
    ''' from its field initializer when AddRange runs. An explicit Nothing array makes AddRange
    ''' throw ArgumentNullException.
    ''' </summary>
    Friend Sub New(pValidatedEntity As Entity,
                  ParamArray pValidationMessages() As EntityValidationMessage)
      '
      ' Set properties.
      _ValidatedEntity = pValidatedEntity
      '
      ' Add passed validation messages.
      ValidationMessages.AddRange(pValidationMessages)
    End Sub
#End Region

#Region "Properties"
    Private _ValidatedEntity As Entity = Nothing
    Friend ReadOnly Property ValidatedEntity As Entity
      Get
        Return _ValidatedEntity
      End Get
    End Property

    Friend ReadOnly Property Success As Boolean
      Get
        ' Success is computed on each read, not stored. Any message added later, through
        ' AddValidationMessage or the exposed list, turns it False.
        Success = ValidationMessages.Count <= 0
      End Get
    End Property

    Private _ValidationMessages As New List(Of EntityValidationMessage)
    ''' <summary>
    ''' This returns the live list rather than a copy. Changes made through it affect Success, the
    ''' grouping and the hierarchy.
    ''' </summary>
    Friend ReadOnly Property ValidationMessages As List(Of EntityValidationMessage)
      Get
        Return _ValidationMessages
      End Get
    End Property
#End Region

#Region "Methods"
    Friend Function GetHierarchy() As EntityValidationResultHierarchy
      Return EntityValidationResultHierarchy.FromResult(Me)
    End Function
    Friend Sub AddValidationMessage(pMessage As EntityValidationMessage)
      ValidationMessages.Add(pMessage)
    End Sub
    ''' <summary>
    ''' Builds the grouping on each call from the current flat list. For example, messages (A,m1),
    ''' (B,m2), (A,m3) give A→[m1,m3] and B→[m2]. Messages keep their original order within each
    ''' entity.
    ''' </summary>
    Friend Function GetValidationMessagesByEntity() As Dictionary(Of Entity, IEnumerable(Of EntityValidationMessage))
      Dim lReturn As New Dictionary(Of Entity, IEnumerable(Of EntityValidationMessage))
      '
      ' Collect validation messages in a dictionary in which the key is an entity.
      For Each lValidationMessage In ValidationMessages
        ' The first message for an entity creates its bucket. A message whose Entity is Nothing
        ' throws here, because Dictionary rejects null keys.
        If Not lReturn.ContainsKey(lValidationMessage.Entity) Then lReturn.Add(lValidationMessage.Entity, New List(Of EntityValidationMessage))
        ' The dictionary's value type is IEnumerable. The cast back to List is needed to append,
        ' and it holds because every bucket is created as a List above.
        DirectCast(lReturn(lValidationMessage.Entity), List(Of EntityValidationMessage)).Add(lValidationMessage)
      Next
      '
      ' Return result.
      Return lReturn
    End Function
    Friend Function GetNotification() As Notification
      Return Entity.CreateValidationFailedNotification(Me)
    End Function
#End Region

    Friend Class EntityValidationResultHierarchy

#Region "Construction and Destruction"
      ''' <summary>
      ''' The constructor is private, so instances come only from FromResult.
      ''' </summary>
      Private Sub New(pValidatedEntityItem As EntityValidationResultHierarchyItem, pComponentEntityItems As IEnumerable(Of EntityValidationResultHierarchyItem))
        _ValidatedEntityItem = pValidatedEntityItem
        _ComponentEntityItems = pComponentEntityItems
      End Sub
#End Region

#Region "Properties"
      Private _ValidatedEntityItem As EntityValidationResultHierarchyItem = Nothing
      ''' <summary>
      ''' The validated entity item.
      ''' </summary>
      Friend ReadOnly Property ValidatedEntityItem As EntityValidationResultHierarchyItem
        Get
          Return _ValidatedEntityItem
        End Get
      End Property

      Private _ComponentEntityItems As IEnumerable(Of EntityValidationResultHierarchyItem) = Nothing
      ''' <summary>
      ''' The component entity items.
      ''' </summary>
      Friend ReadOnly Property ComponentEntityItems As IEnumerable(Of EntityValidationResultHierarchyItem)
        Get
          Return _ComponentEntityItems
        End Get
      End Property
#End Region

#Region "Methods - Construction"
      Friend Shared Function FromResult(pResult As EntityValidationResult) As EntityValidationResultHierarchy
        Dim lValidatedEntityItem As EntityValidationResultHierarchyItem = Nothing
        Dim lComponentEntityItems As New List(Of EntityValidationResultHierarchyItem)
        Dim lComponentEntityMessages As List(Of Localization.LocalizableString) = Nothing
        Dim lValidationMessagesByEntity As Dictionary(Of Entity, IEnumerable(Of EntityValidationMessage)) = Nothing
        '
        ' Get all validation messages by entity.
        lValidationMessagesByEntity = pResult.GetValidationMessagesByEntity()
        '
        ' Create the validated entity item.
        lValidatedEntityItem = New EntityValidationResultHierarchyItem(pResult.ValidatedEntity, New Localization.LocalizableString() {})
        '
        ' Create the validated entity item with its messages.
        For Each lEntity In lValidationMessagesByEntity.Keys
          ' The match is by Id, not by reference, so another instance with the same Id counts as
          ' the validated entity. If several keys share that Id, the last one enumerated replaces
          ' the item.
          If lEntity.Id = pResult.ValidatedEntity.Id Then
            lComponentEntityMessages = New List(Of Localization.LocalizableString)
            For Each lValidationMessage In lValidationMessagesByEntity(lEntity)
              lComponentEntityMessages.Add(lValidationMessage.Content)
            Next
            ' The item takes the dictionary key entity, which may be a different instance from
            ' pResult.ValidatedEntity.
            lValidatedEntityItem = New EntityValidationResultHierarchyItem(lEntity, lComponentEntityMessages.ToArray())
          End If
        Next
        '
        ' Create the entity items for all child entities.
        For Each lEntity In lValidationMessagesByEntity.Keys
          ' Every entity with a different Id becomes a component item. In the example above, with
          ' A validated, B becomes a component item carrying [m2]. Entities that have no messages
          ' get no item.
          If lEntity.Id <> pResult.ValidatedEntity.Id Then
            lComponentEntityMessages = New List(Of Localization.LocalizableString)
            For Each lValidationMessage In lValidationMessagesByEntity(lEntity)
              lComponentEntityMessages.Add(lValidationMessage.Content)
            Next
            lComponentEntityItems.Add(New EntityValidationResultHierarchyItem(lEntity, lComponentEntityMessages.ToArray()))
          End If
        Next
        '
        ' Create entity validation hierarchy result and return it.
        FromResult = New EntityValidationResultHierarchy(pValidatedEntityItem:=lValidatedEntityItem,
                                                         pComponentEntityItems:=lComponentEntityItems.ToArray())
      End Function
#End Region

    End Class

    Friend Class EntityValidationResultHierarchyItem
      ''' <summary>
      ''' The messages array is stored as given, without copying. A caller that keeps a reference
      ''' can still change its elements.
      ''' </summary>
      Friend Sub New(pEntity As Entity, pMessage As QuabeTor.Server.Localization.LocalizableString())
        _Entity = pEntity
        _Messages = pMessage
      End Sub

      Private _Entity As Entity = Nothing
      Friend ReadOnly Property Entity As Entity
        Get
          Return _Entity
        End Get
      End Property

      Private _Messages As QuabeTor.Server.Localization.LocalizableString() = Nothing
      Friend ReadOnly Property Messages As QuabeTor.Server.Localization.LocalizableString()
        Get
          Return _Messages
        End Get
      End Property
    End Class

  End Class
#End Region

End Namespace
