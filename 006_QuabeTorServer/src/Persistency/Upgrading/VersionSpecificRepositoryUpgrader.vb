' Holds the shared base for repository upgraders tied to one storage version: a nested model
' parsed from an XML description, plus a log writer. The model lists the root entity types, which
' properties and child entity lists are indexed per entity type, and which properties and child
' lists hold references along with their cascade flags. Persist uses that model to write a root
' entity, then recompute its index rows and then its reference rows. Each rebuild first deletes
' every existing row for the entity's Id, so after a call the repository reflects only the
' entity's current in-memory state.
Imports QuabeTor.Server.Logging
Imports QuabeTor.Server.Persistency.Abstraction
Imports QuabeTor.Server.Xml

Namespace Persistency.Upgrading
  ''' <summary>
  ''' Being MustInherit, it is used only through derived classes; it adds the nested model type and
  ''' one log writer that all of them share.
  ''' </summary>
  Friend MustInherit Class VersionSpecificRepositoryUpgrader
#Region "Internal sub-types"
    ''' <summary>
    ''' Filled once by its constructor and only read afterwards; every lookup matches entity type
    ''' and member names by exact, case-sensitive string comparison.
    ''' </summary>
    Protected Class UpgraderEntityModel
      Private _RootEntityTypeNames As List(Of String) = New List(Of String)   'list of those entity types, which are relevant for the upgrade
      Private _IndexedPropertyNamesByRootEntityTypeNames As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))   'property names (value)of all indexed properties, indexed by the names of their containing entity types (key)
      Private _IndexedChildEntityListNamesByRootEntityTypeNames As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))  'property names of all indexed child entity lists, indexed by the names of their containing entity types (key)
      Private _ReferenceEntityProperties As List(Of ReferenceEntityProperty) = New List(Of ReferenceEntityProperty)   'details of those properties that are references to other entities, which are part of a root reference
      Private _ReferencingChildEntityLists As List(Of ReferencingChildEntityList) = New List(Of ReferencingChildEntityList)   'details of those child entity lists that contain references to other entities, which are part of a root reference

#Region "Internal properties"
      Friend ReadOnly Property RootEntityTypeNames As List(Of String)
        Get
          Return _RootEntityTypeNames
        End Get
      End Property

      Friend ReadOnly Property IndexedPropertyNamesByRootEntityTypeNames As Dictionary(Of String, List(Of String))
        Get
          Return _IndexedPropertyNamesByRootEntityTypeNames
        End Get
      End Property

      Friend ReadOnly Property IndexedChildEntityListNamesByRootEntityTypeNames As Dictionary(Of String, List(Of String))
        Get
          Return _IndexedChildEntityListNamesByRootEntityTypeNames
        End Get
      End Property

      Private ReadOnly Property ReferenceEntityProperties As List(Of ReferenceEntityProperty)
        Get
          Return _ReferenceEntityProperties
        End Get
      End Property

      Private ReadOnly Property ReferencingChildEntityLists As List(Of ReferencingChildEntityList)
        Get
          Return _ReferencingChildEntityLists
        End Get
      End Property
#End Region

      ''' <summary>
      ''' Walks the direct children of the XML root element and dispatches on tag name; elements
      ''' with any other tag are silently skipped. A missing attribute reads as an empty string, so
      ''' a missing name attribute stores an empty key rather than failing.
      ''' </summary>
      Friend Sub New(pXmlCode As String)
        Dim xmlDoc As XmlDocument = Nothing


        xmlDoc = XmlDocument.FromString(pXmlCode)
        For Each xmlElement As XmlElement In xmlDoc.RootElement.Elements
          Select Case xmlElement.TagName
            Case "RootEntityType"
              Me.RootEntityTypeNames.Add(xmlElement.GetAttribute("TypeName", ""))
            Case "IndexedProperty"
              ' Groups property names by entity type, creating the list the first time a type
              ' appears; a repeated entry is added twice, which does not change the Contains
              ' lookups below.
              If Not Me.IndexedPropertyNamesByRootEntityTypeNames.ContainsKey(xmlElement.GetAttribute("EntityTypeName", "")) Then Me.IndexedPropertyNamesByRootEntityTypeNames.Add(xmlElement.GetAttribute("EntityTypeName", ""), New List(Of String))
              Me.IndexedPropertyNamesByRootEntityTypeNames(xmlElement.GetAttribute("EntityTypeName", "")).Add(xmlElement.GetAttribute("PropertyName", ""))
            Case "IndexChildEntityList"
              ' Only elements tagged exactly "IndexChildEntityList" feed this map.
              If Not Me.IndexedChildEntityListNamesByRootEntityTypeNames.ContainsKey(xmlElement.GetAttribute("EntityTypeName", "")) Then Me.IndexedChildEntityListNamesByRootEntityTypeNames.Add(xmlElement.GetAttribute("EntityTypeName", ""), New List(Of String))
              Me.IndexedChildEntityListNamesByRootEntityTypeNames(xmlElement.GetAttribute("EntityTypeName", "")).Add(xmlElement.GetAttribute("ChildEntityListName", ""))
            Case "ReferenceProperty"
              ' ReferenceType counts as root only when it equals "Root" exactly, so "root" gives
              ' False. CascadedDeletion has no default and goes through Convert.ToBoolean, which
              ' accepts "True"/"false" in any case but throws FormatException on an empty or
              ' missing value. Example: ReferenceType="Root" CascadedDeletion="true" gives a root
              ' reference with cascaded deletion.
              Me.ReferenceEntityProperties.Add(New ReferenceEntityProperty(xmlElement.GetAttribute("ReferencingEntityType", ""), xmlElement.GetAttribute("PropertyName", ""), xmlElement.GetAttribute("ReferenceType", "") = "Root", Convert.ToBoolean(xmlElement.GetAttribute("CascadedDeletion", ""))))
            Case "ChildEntityList"
              ' CascadedRemoval is required the same way, while CascadedDeletion defaults to
              ' "False" when absent, so a list element with CascadedRemoval="false" and no
              ' CascadedDeletion parses without error.
              Me.ReferencingChildEntityLists.Add(New ReferencingChildEntityList(xmlElement.GetAttribute("ReferencingEntityType", ""), xmlElement.GetAttribute("ChildEntityListName", ""), xmlElement.GetAttribute("ReferenceType", "") = "Root", Convert.ToBoolean(xmlElement.GetAttribute("CascadedRemoval", "")), Convert.ToBoolean(xmlElement.GetAttribute("CascadedDeletion", Boolean.FalseString))))
          End Select

        Next
      End Sub


      ''' <summary>
      ''' Checks the key first so an entity type with no indexed properties yields False instead of
      ''' a KeyNotFoundException from the indexer.
      ''' </summary>
      Private Function IsIndexedProperty(pRootEntityTypeName As String, pPropertyName As String) As Boolean
        If Not Me.IndexedPropertyNamesByRootEntityTypeNames.ContainsKey(pRootEntityTypeName) Then
          Return False
        Else
          Return Me.IndexedPropertyNamesByRootEntityTypeNames(pRootEntityTypeName).Contains(pPropertyName)
        End If
      End Function

      Private Function IsIndexedChildEntityList(pRootEntityTypeName As String, pChildEntityListName As String) As Boolean
        If Not Me.IndexedChildEntityListNamesByRootEntityTypeNames.ContainsKey(pRootEntityTypeName) Then
          Return False
        Else
          Return Me.IndexedChildEntityListNamesByRootEntityTypeNames(pRootEntityTypeName).Contains(pChildEntityListName)
        End If
      End Function


      ''' <summary>
      ''' Deletes all index rows for the entity's Id before inserting, so values that were changed
      ''' or removed do not leave stale rows behind. Each indexed property adds one row with its
      ''' current value. An indexed child list adds one row per contained entity, all under the list
      ''' name: a list "Items" holding three entities produces three InsertIndex calls keyed
      ''' "Items".
      ''' </summary>
      Friend Sub RebuildIndices(pEntity As AbstractRootEntity, pRepository As AbstractRepository)
        pRepository.DeleteIndices(pEntity.Id)

        For Each entityProperty As AbstractEntityProperty In pEntity.GetProperties
          If Me.IsIndexedProperty(pEntity.EntityTypeName, entityProperty.Name) Then
            pRepository.InsertIndex(pEntity.Id, entityProperty.Name, entityProperty.Value)
          End If
        Next

        For Each eList As ChildAbstractEntityList In pEntity.GetChildEntityLists
          If Me.IsIndexedChildEntityList(pEntity.EntityTypeName, eList.Name) Then
            For Each containedEntity As AbstractEntity In eList.Entities
              pRepository.InsertIndex(pEntity.Id, eList.Name, containedEntity)
            Next
          End If
        Next
      End Sub

      ''' <summary>
      ''' The entity is stored first, then its index rows and reference rows are regenerated from
      ''' the same in-memory object; both rebuilds key their rows by pEntity.Id.
      ''' </summary>
      Friend Sub Persist(pEntity As AbstractRootEntity, pRepository As AbstractRepository)
        pRepository.PersistEntity(pEntity)
        Me.RebuildIndices(pEntity, pRepository)
        Me.RebuildReferences(pEntity, pRepository)
      End Sub


      ''' <summary>
      ''' Linear scan returning the first matching description, or Nothing when the property was not
      ''' described in the XML.
      ''' </summary>
      Private Function GetReferenceProperty(pEntityTypeName As String, pPropertyName As String) As ReferenceEntityProperty
        For Each referencingProperty As ReferenceEntityProperty In Me.ReferenceEntityProperties
          If referencingProperty.EntityTypeName = pEntityTypeName AndAlso referencingProperty.PropertyName = pPropertyName Then
            Return referencingProperty
          End If
        Next
        Return Nothing
      End Function

      Private Function GetReferencingList(pEntityTypeName As String, pChildEntityListName As String) As ReferencingChildEntityList
        For Each referencingList As ReferencingChildEntityList In Me.ReferencingChildEntityLists
          If pEntityTypeName = referencingList.EntityTypeName AndAlso pChildEntityListName = referencingList.ChildEntityListName Then
            Return referencingList
          End If
        Next
        Return Nothing
      End Function

      ''' <summary>
      ''' Clears all reference rows owned by the root entity, then re-inserts one row per qualifying
      ''' reference reported by GetReferences. The description is looked up by the type of the
      ''' entity that directly holds the reference, which may be a nested entity rather than the
      ''' root, while the row is stored under the root's Id and type.
      ''' </summary>
      Friend Sub RebuildReferences(pEntity As AbstractRootEntity, pRepository As AbstractRepository)
        Dim referenceProperty As ReferenceEntityProperty = Nothing
        Dim referencingList As ReferencingChildEntityList = Nothing

        pRepository.DeleteReferences(pEntity.Id)

        For Each reference As AbstractEntityReference In pEntity.GetReferences
          Select Case reference.ReferenceContainerType
            Case AbstractEntityReferenceContainerType.EntityProperty
              referenceProperty = Me.GetReferenceProperty(reference.ReferencingEntity.EntityTypeName, reference.EntityProperty.Name)
              ' References with no description, or not marked as root references, are skipped
              ' without any row or error. Property references always store False for cascaded
              ' removal, because only child lists carry that flag.
              If referenceProperty IsNot Nothing AndAlso referenceProperty.IsRootReference Then
                pRepository.InsertReference(pEntity.Id, pEntity.EntityTypeName, reference.ReferencingEntity.Id, reference.ReferencingEntity.EntityTypeName, reference.EntityProperty.Name, reference.ReferencedEntity.Id, reference.ReferencedEntity.EntityTypeName, referenceProperty.CascadedDeletion, False)
              End If
            Case AbstractEntityReferenceContainerType.ChildEntityList
              referencingList = Me.GetReferencingList(reference.ReferencingEntity.EntityTypeName, reference.ChildEntityList.Name)
              If referencingList IsNot Nothing AndAlso referencingList.IsRootReference Then
                ' List references store both of the list's flags, CascadedDeletion and
                ' CascadedRemoval, in that argument order.
                pRepository.InsertReference(pEntity.Id, pEntity.EntityTypeName, reference.ReferencingEntity.Id, reference.ReferencingEntity.EntityTypeName, reference.ChildEntityList.Name, reference.ReferencedEntity.Id, reference.ReferencedEntity.EntityTypeName, referencingList.CascadedDeletion, referencingList.CascadedRemoval)
              End If
          End Select
        Next
      End Sub

      ''' <summary>
      ''' Holds one parsed reference-property description; its values are fixed by the constructor
      ''' and exposed read-only.
      ''' </summary>
      Private Class ReferenceEntityProperty
        Private _EntityTypeName As String = String.Empty
        Private _PropertyName As String = String.Empty
        Private _IsRootReference As Boolean = False
        Private _CascadedDeletion As Boolean = False

        Friend ReadOnly Property EntityTypeName As String
          Get
            Return _EntityTypeName
          End Get
        End Property

        Friend ReadOnly Property PropertyName As String
          Get
            Return _PropertyName
          End Get
        End Property

        Friend ReadOnly Property IsRootReference As Boolean
          Get
            Return _IsRootReference
          End Get
        End Property

        Friend ReadOnly Property CascadedDeletion As Boolean
          Get
            Return _CascadedDeletion
          End Get
        End Property


        Friend Sub New(pEntityTypeName As String, pPropertyName As String, pIsRootReference As Boolean, pCascadedDeletion As Boolean)
          Me._EntityTypeName = pEntityTypeName
          Me._PropertyName = pPropertyName
          Me._IsRootReference = pIsRootReference
          Me._CascadedDeletion = pCascadedDeletion
        End Sub
      End Class

      ''' <summary>
      ''' Like ReferenceEntityProperty, but it describes a child entity list of references and adds
      ''' the CascadedRemoval flag.
      ''' </summary>
      Private Class ReferencingChildEntityList
        Private _EntityTypeName As String = String.Empty
        Private _ChildEntityListName As String = String.Empty
        Private _IsRootReference As Boolean = False
        Private _CascadedRemoval As Boolean = False
        Private _CascadedDeletion As Boolean = False


        Friend ReadOnly Property EntityTypeName As String
          Get
            Return _EntityTypeName
          End Get
        End Property

        Friend ReadOnly Property ChildEntityListName As String
          Get
            Return _ChildEntityListName
          End Get
        End Property

        Friend ReadOnly Property IsRootReference As Boolean
          Get
            Return _IsRootReference
          End Get
        End Property

        Friend ReadOnly Property CascadedRemoval As Boolean
          Get
            Return _CascadedRemoval
          End Get
        End Property

        Friend ReadOnly Property CascadedDeletion As Boolean
          Get
            Return _CascadedDeletion
          End Get
        End Property

        Friend Sub New(pEntityTypeName As String, pChildEntityListName As String, pIsRootReference As Boolean, pCascadedRemoval As Boolean, pCascadedDeletion As Boolean)
          Me._EntityTypeName = pEntityTypeName
          Me._ChildEntityListName = pChildEntityListName
          Me._IsRootReference = pIsRootReference
          Me._CascadedRemoval = pCascadedRemoval
          Me._CascadedDeletion = pCascadedDeletion
        End Sub
      End Class
    End Class
#End Region

#Region "Shared logging infrastructure"
    ''' <summary>
    ''' A single Shared instance serves every derived upgrader, and it is labelled with this base
    ''' class's name via NameOf rather than with the derived type's name.
    ''' </summary>
    Friend Shared ReadOnly Property LogWriter As RawLogWriter = New RawLogWriter(NameOf(VersionSpecificRepositoryUpgrader))
#End Region
  End Class
End Namespace
