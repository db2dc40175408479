' Builds a shared registry of entity definitions, keyed by simple type name, by scanning types for
' Entity and its subclasses. It then checks the whole model against structural rules and throws on
' the first violation. Initialize must run before any lookup, creation or XML export, because they
' all read the same shared dictionary. Lookups by type or by entity reduce to the name lookup, and
' CreateEntity invokes the constructor stored in the definition. ToXmlCode flattens root types,
' indexes, references and child lists into one XML document.
Imports QuabeTor.Server.Runtime

Namespace Persistency.Model

  ''' <summary>
  ''' Represents the persistency-specific domain model, i.e. the type definitions of all entities.
  ''' This class defines the base model of the system. All system extensions must adhere to it.
  ''' This class to expose are public definitions relevant for specifying queries and patches.
  ''' </summary>
  Friend Class EntityModel

    ''' <summary>
    ''' Keyed by Type.Name without namespace, so two entity classes with the same simple name make
    ''' Initialize throw on Add. Being Shared, it holds one model per application domain, and a
    ''' second Initialize call throws on the first duplicate key.
    ''' </summary>
    Private Shared ReadOnly Property EntityDefinitionsByName As New Dictionary(Of String, EntityDefinition)
    Friend Shared ReadOnly Property EntityDefinitions As IEnumerable(Of EntityDefinition)
      Get
        ' Hands out the dictionary's live value collection, not a snapshot, in the dictionary's
        ' enumeration order.
        Return EntityDefinitionsByName.Values
      End Get
    End Property

    ''' <summary>
    ''' With pIgnoreTypeLoadExceptions the type list comes from RuntimeContext; otherwise GetTypes
    ''' on the executing assembly is used, whose failure propagates. Each definition is built with
    ''' the complete type list, not just the entity types.
    ''' </summary>
    Friend Shared Sub Initialize(Optional pIgnoreTypeLoadExceptions As Boolean = False)
      Dim xTypes As IEnumerable(Of Type) = Nothing
      If pIgnoreTypeLoadExceptions Then
        xTypes = RuntimeContext.GetTypesIgnoringTypeLoadExceptions
      Else
        xTypes = System.Reflection.Assembly.GetExecutingAssembly.GetTypes
      End If
      For Each xType As Type In xTypes
        ' Entity itself is registered here, unlike IsEntityType, which accepts only strict
        ' subclasses.
        If xType Is GetType(Entity) OrElse xType.IsSubclassOf(GetType(Entity)) Then
          EntityDefinitionsByName.Add(xType.Name, New EntityDefinition(xType, xTypes))
        End If
      Next
      ' Runs only after every definition is added, so each rule sees the complete model. If it
      ' throws, the definitions already added stay in the dictionary.
      Validate()
    End Sub

    ''' <summary>
    ''' Runs independent passes over all definitions, each throwing on its first violation. When
    ''' several rules are broken, the pass order decides which message is reported.
    ''' </summary>
    Private Shared Sub Validate()

      'restrict entity type categories
      For Each xEntityDefinition As EntityDefinition In EntityDefinitions
        ' Abstract types are exempt. A concrete class inheriting directly from Entity, neither
        ' from RootEntity nor from ComponentEntity, fails here.
        If Not xEntityDefinition.EntityType.IsAbstract Then
          If Not IsRootEntityType(xEntityDefinition.EntityType) AndAlso Not IsComponentEntityType(xEntityDefinition.EntityType) Then Throw New Exception("Entity type '" & xEntityDefinition.EntityTypeName & "' is neither a root nor a component entity type.")
        End If
      Next

      'restrict generic entity types
      For Each xEntityDefinition As EntityDefinition In EntityDefinitions
        ' Generic entity types are accepted only as abstract bases, so a concrete generic class is
        ' rejected while a non-generic subclass of it passes.
        If xEntityDefinition.EntityType.IsGenericType AndAlso Not xEntityDefinition.EntityType.IsAbstract Then Throw New Exception("Entity type '" & xEntityDefinition.EntityTypeName & "' must be inherited, because it is a generic type.")
      Next

      'restrict generic entity types that are referenced by entity type properties
      For Each xEntityDefinition As EntityDefinition In EntityDefinitions
        For Each xEntityPropertyDefinition As EntityPropertyDefinition In xEntityDefinition.PropertyDefinitions
          ' Checks the referenced value type, so even a reference to an abstract generic entity
          ' type is rejected.
          If xEntityPropertyDefinition.IsReference AndAlso xEntityPropertyDefinition.ValueType.IsGenericType Then
            Throw New Exception("Property '" & xEntityPropertyDefinition.Name & "' of entity type '" & xEntityDefinition.EntityTypeName & "' references a generic entity type.")
          End If
        Next
      Next

      'entity property validation
      For Each xEntityDefinition As EntityDefinition In EntityDefinitions
        For Each xEntityPropertyDefinition As EntityPropertyDefinition In xEntityDefinition.PropertyDefinitions
          ' CascadedDeletion needs both a reference property and a root owner; the reference check
          ' comes first, so a non-reference property on a component reports that message.
          If xEntityPropertyDefinition.Features.Contains(EntityPropertyFeature.CascadedDeletion) Then
            If Not xEntityPropertyDefinition.IsReference Then Throw New Exception("Property feature 'CascadedDeletion' is only valid on reference properties.")
            If Not IsRootEntityType(xEntityDefinition.EntityType) Then Throw New Exception("Property feature 'CascadedDeletion' is only valid on properties of root entities.")
          End If
        Next
      Next

      'entity property userinvisibleinreferencepath validation
      For Each xEntityDefinition As EntityDefinition In EntityDefinitions
        For Each xEntityPropertyDefinition As EntityPropertyDefinition In xEntityDefinition.PropertyDefinitions
          ' Only the reference requirement applies here; the owner may be a root or a component.
          If xEntityPropertyDefinition.Features.Contains(EntityPropertyFeature.UserInvisibleInReferencePath) AndAlso Not xEntityPropertyDefinition.IsReference Then
            Throw New Exception("Property feature 'UserInvisibleInReferencePath' is only valid on reference properties.")
          End If
        Next
      Next

      'child entity list validation
      For Each xEntityDefinition As EntityDefinition In EntityDefinitions
        For Each xChildEntityListDefinition As ChildEntityListDefinition In xEntityDefinition.ChildEntityListDefinitions
          If xChildEntityListDefinition.Features.Contains(CType(EntityPropertyFeature.CascadedDeletion, ChildEntityListFeature)) Then
            If Not IsRootEntityType(xEntityDefinition.EntityType) Then Throw New Exception("Property feature 'CascadedDeletion' is only valid on child entity lists of root entities.")
          End If
        Next
      Next

      'restrict use of auto-deletion for Child Entity Lists
      For Each xEntityDefinition As EntityDefinition In EntityDefinitions
        For Each xChildEntityListDefinition As ChildEntityListDefinition In xEntityDefinition.ChildEntityListDefinitions
          ' CascadedRemoval is allowed only when the list's reference type is Root; Component or
          ' any other value throws.
          If xChildEntityListDefinition.ReferenceType <> EntityReferenceType.Root AndAlso xChildEntityListDefinition.Features.Contains(ChildEntityListFeature.CascadedRemoval) Then Throw New Exception("Child Entity Lists must not support auto-deletion if they reference anything other than master entities.")
        Next
      Next

      'indexed properties are only available for root entities
      For Each xEntityDefinition As EntityDefinition In EntityDefinitions
        ' Any Indexed property on a non-root type throws, whether or not it is a reference.
        If Not IsRootEntityType(xEntityDefinition.EntityType) Then
          For Each xEntityPropertyDefinition As EntityPropertyDefinition In xEntityDefinition.PropertyDefinitions
            If xEntityPropertyDefinition.Features.Contains(EntityPropertyFeature.Indexed) Then Throw New Exception("Only entity properties of root entities may be indexed.")
          Next
        End If
      Next

      'indexed properties that reference components are not allowed
      For Each xEntityDefinition As EntityDefinition In EntityDefinitions
        If IsRootEntityType(xEntityDefinition.EntityType) Then
          For Each xEntityPropertyDefinition As EntityPropertyDefinition In xEntityDefinition.PropertyDefinitions
            If xEntityPropertyDefinition.IsReference Then
              ' Only indexed references to components are rejected; indexed references to roots
              ' and non-reference indexed properties pass.
              If xEntityPropertyDefinition.ReferenceType = EntityReferenceType.Component Then
                If xEntityPropertyDefinition.Features.Contains(EntityPropertyFeature.Indexed) Then Throw New Exception("Indexed entity properties cannot reference components.")
              End If
            End If
          Next
        End If
      Next

      'child entity lists may only be indexed at root entities
      For Each xEntityDefinition As EntityDefinition In EntityDefinitions
        ' Mirrors the property rule for child lists: Indexed is only accepted when the owner
        ' derives from RootEntity.
        If Not IsRootEntityType(xEntityDefinition.EntityType) Then
          For Each xChildEntityListDefinition As ChildEntityListDefinition In xEntityDefinition.ChildEntityListDefinitions
            If xChildEntityListDefinition.Features.Contains(ChildEntityListFeature.Indexed) Then Throw New Exception("Only child entity lists of root entities may be indexed.")
          Next
        End If
      Next

      'indexed child entity lists that reference components are not allowed
      For Each xEntityDefinition As EntityDefinition In EntityDefinitions
        If IsRootEntityType(xEntityDefinition.EntityType) Then
          For Each xChildEntityListDefinition As ChildEntityListDefinition In xEntityDefinition.ChildEntityListDefinitions
            If xChildEntityListDefinition.Features.Contains(ChildEntityListFeature.Indexed) Then
              ' Reached only for root owners with an indexed list, so an unindexed component list
              ' on a root passes.
              If xChildEntityListDefinition.ReferenceType = EntityReferenceType.Component Then Throw New Exception("Indexed child entity lists cannot reference components.")
            End If
          Next
        End If
      Next

    End Sub

    Friend Shared Function IsEntityType(pType As Type) As Boolean
      ' IsSubclassOf is false for the type itself, so GetType(Entity) returns False; the three
      ' checks below behave the same for their base classes.
      If pType.IsSubclassOf(GetType(Entity)) Then Return True
      Return False
    End Function

    Friend Shared Function IsRootEntityType(pType As Type) As Boolean
      If pType.IsSubclassOf(GetType(RootEntity)) Then Return True
      Return False
    End Function

    Friend Shared Function IsComponentEntityType(pType As Type) As Boolean
      If pType.IsSubclassOf(GetType(ComponentEntity)) Then Return True
      Return False
    End Function

    Friend Shared Function IsSingletonEntityType(pType As Type) As Boolean
      If pType.IsSubclassOf(GetType(SingletonEntity)) Then Return True
      Return False
    End Function

    Friend Shared Function CreateEntity(pType As Type) As Entity
      ' Unknown types throw from the lookup before anything is constructed; Invoke is called
      ' without arguments.
      Return GetEntityDefinition(pType).Constructor.Invoke
    End Function

    Friend Shared Function CreateEntity(pTypeName As String) As Entity
      ' Resolves the name to a type and back through the Type overload, so one creation costs two
      ' dictionary lookups.
      Return CreateEntity(GetEntityDefinition(pTypeName).EntityType)
    End Function

    Friend Shared Function GetEntityDefinition(pName As String) As EntityDefinition
      Dim xEntityDefinition As EntityDefinition = Nothing
      ' Missing names throw instead of returning Nothing. The default string comparer makes the
      ' match exact and case-sensitive.
      If Not EntityDefinitionsByName.TryGetValue(pName, xEntityDefinition) Then Throw New Exception("An entity definition for entity type '" & pName & "' does not exist.")
      Return xEntityDefinition
    End Function

    Friend Shared Function GetEntityDefinition(pType As Type) As EntityDefinition
      ' Only the simple name is used, so a same-named class in another namespace resolves to the
      ' registered definition.
      Return GetEntityDefinition(pType.Name)
    End Function

    Friend Shared Function GetEntityDefinition(pEntity As Entity) As EntityDefinition
      ' Uses the runtime type, so an instance of a subclass resolves to the subclass's own
      ' definition.
      Return GetEntityDefinition(pEntity.GetType.Name)
    End Function

    Friend Shared Function GetInstantiatableEntityDefinitions() As IEnumerable(Of EntityDefinition)
      ' Builds a fresh list filtered by CanBeInstantiated, which is empty rather than Nothing when
      ' no definition qualifies.
      Dim xEntityDefinitions As New List(Of EntityDefinition)
      For Each xEntityDefinition In EntityDefinitions
        If xEntityDefinition.CanBeInstantiated Then xEntityDefinitions.Add(xEntityDefinition)
      Next
      Return xEntityDefinitions
    End Function

    ''' <summary>
    ''' Emits a flat sequence of elements under one EntityModel root. Per definition the groups
    ''' follow a fixed order: RootEntityType, IndexedProperty, ReferenceProperty,
    ''' IndexedChildEntityList and ChildEntityList. Boolean attributes are written through ToString,
    ''' giving "True" or "False".
    ''' </summary>
    Friend Shared Function ToXmlCode() As String

      Dim xDocument As Xml.XmlDocument = Nothing
      Dim xElement As Xml.XmlElement = Nothing

      xDocument = New Xml.XmlDocument
      xDocument.RootElement = New Xml.XmlElement("EntityModel")

      For Each xEntityDefinition As EntityDefinition In EntityDefinitions

        ' Only root types get a RootEntityType element; component and abstract non-root types
        ' appear only through their properties and lists.
        If IsRootEntityType(xEntityDefinition.EntityType) Then
          xElement = New Xml.XmlElement("RootEntityType")
          xElement.SetAttribute("TypeName", xEntityDefinition.EntityTypeName)
          xDocument.RootElement.AppendElement(xElement)
        End If

        For Each xPropertyDefinition As EntityPropertyDefinition In xEntityDefinition.PropertyDefinitions
          If xPropertyDefinition.Features.Contains(EntityPropertyFeature.Indexed) Then
            xElement = New Xml.XmlElement("IndexedProperty")
            xElement.SetAttribute("EntityTypeName", xEntityDefinition.EntityTypeName)
            xElement.SetAttribute("PropertyName", xPropertyDefinition.Name)
            xDocument.RootElement.AppendElement(xElement)
          End If
        Next

        ' A second pass over the same properties, so an indexed reference yields both an
        ' IndexedProperty and a ReferenceProperty element.
        For Each xPropertyDefinition As EntityPropertyDefinition In xEntityDefinition.PropertyDefinitions
          If xPropertyDefinition.IsReference Then
            xElement = New Xml.XmlElement("ReferenceProperty")
            xElement.SetAttribute("ReferencingEntityType", xPropertyDefinition.OwnerDefinition.EntityTypeName)
            xElement.SetAttribute("PropertyName", xPropertyDefinition.Name)
            xElement.SetAttribute("ReferenceType", xPropertyDefinition.ReferenceType.ToString)
            ' Written for every reference, so consumers can read an explicit "False" instead of
            ' relying on a missing attribute.
            xElement.SetAttribute("CascadedDeletion", xPropertyDefinition.Features.Contains(EntityPropertyFeature.CascadedDeletion).ToString)
            xDocument.RootElement.AppendElement(xElement)
          End If
        Next

        For Each xChildEntityListDefinition As ChildEntityListDefinition In xEntityDefinition.ChildEntityListDefinitions
          If xChildEntityListDefinition.Features.Contains(ChildEntityListFeature.Indexed) Then
            xElement = New Xml.XmlElement("IndexedChildEntityList")
            xElement.SetAttribute("EntityTypeName", xEntityDefinition.EntityTypeName)
            xElement.SetAttribute("ChildEntityListName", xChildEntityListDefinition.Name)
            xDocument.RootElement.AppendElement(xElement)
          End If
        Next

        ' Every child list is written regardless of features, so an indexed list appears twice,
        ' once per element kind.
        For Each xChildEntityListDefinition As ChildEntityListDefinition In xEntityDefinition.ChildEntityListDefinitions
          xElement = New Xml.XmlElement("ChildEntityList")
          xElement.SetAttribute("ReferencingEntityType", xChildEntityListDefinition.OwnerDefinition.EntityTypeName)
          xElement.SetAttribute("ChildEntityListName", xChildEntityListDefinition.Name)
          xElement.SetAttribute("ReferenceType", xChildEntityListDefinition.ReferenceType.ToString)
          xElement.SetAttribute("CascadedRemoval", xChildEntityListDefinition.Features.Contains(ChildEntityListFeature.CascadedRemoval).ToString)
          xElement.SetAttribute("CascadedDeletion", xChildEntityListDefinition.Features.Contains(ChildEntityListFeature.CascadedDeletion).ToString)
          xDocument.RootElement.AppendElement(xElement)
        Next

      Next

      ' The whole model is returned as one string; its order follows dictionary enumeration of the
      ' definitions.
      Return xDocument.GetXmlCode
    End Function

  End Class

End Namespace
