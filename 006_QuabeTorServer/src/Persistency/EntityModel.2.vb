Imports System.Reflection

Namespace Persistency

  ''' <summary>
  ''' Provides the data structure model of all entities.
  ''' </summary>
  Friend Class EntityModel

    Private Shared m_IsInitializing As Boolean = False

    ''' <summary>
    ''' Only Initialize writes these caches. A second Initialize call throws on the duplicate keys
    ''' added to the Dictionary caches.
    ''' </summary>
    Private Shared _CachedEntityTypes As New List(Of Type)
    Private Shared _CachedEntityTypesByName As New Dictionary(Of String, Type)
    Private Shared _CachedEntityAttributesByType As New Dictionary(Of Type, EntityAttribute)
    Private Shared _CachedEntityPropertyFields As New Collections.ConcurrentDictionary(Of Type, Collections.ConcurrentDictionary(Of String, EntityTypePropertyField))
    Private Shared _CachedChildEntityListFields As New Collections.ConcurrentDictionary(Of Type, EntityTypeChildEntityListField())
    Private Shared ReadOnly Property CachedEntityTypes As List(Of Type)
      Get
        Return _CachedEntityTypes
      End Get
    End Property
    Private Shared ReadOnly Property CachedEntityTypesByName As Dictionary(Of String, Type)
      Get
        Return _CachedEntityTypesByName
      End Get
    End Property
    Private Shared ReadOnly Property CachedEntityAttributesByType As Dictionary(Of Type, EntityAttribute)
      Get
        Return _CachedEntityAttributesByType
      End Get
    End Property
    Private Shared ReadOnly Property CachedEntityPropertyFields As Collections.ConcurrentDictionary(Of Type, Collections.ConcurrentDictionary(Of String, EntityTypePropertyField))
      Get
        Return _CachedEntityPropertyFields
      End Get
    End Property
    Private Shared ReadOnly Property CachedChildEntityListFields As Collections.ConcurrentDictionary(Of Type, EntityTypeChildEntityListField())
      Get
        Return _CachedChildEntityListFields
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets whether the data structure model is currently being initialized.
    ''' </summary>
    Friend Shared Property IsInitializing As Boolean
      Get
        Return m_IsInitializing
      End Get
      Private Set
        m_IsInitializing = Value
      End Set
    End Property

    ''' <summary>
    ''' Processes all entity types in this assembly, fetches all relevant entity information
    ''' and caches them inside this class.
    ''' </summary>
    Friend Shared Sub Initialize()
      Dim TypePropertyFields As New List(Of EntityTypePropertyField)
      Dim EntityPropertyAttribute As EntityPropertyAttribute = Nothing

      Dim TypeChildEntityListFields As New List(Of EntityTypeChildEntityListField)
      Dim ChildEntityListAttribute As ChildEntityListAttribute = Nothing

      IsInitializing = True

      ' Find all entity types
      For Each TypeInfo As Type In Reflection.Assembly.GetExecutingAssembly.GetTypes
        ' The attribute lookup follows inherited attributes, so subclasses of an annotated class
        ' are found too. Entity itself is skipped even if annotated, and a type carrying two
        ' EntityAttribute subclasses throws AmbiguousMatchException.
        If TypeInfo IsNot GetType(Entity) AndAlso TypeInfo.GetCustomAttribute(Of EntityAttribute) IsNot Nothing Then
          CachedEntityTypes.Add(TypeInfo)
          ' Keys are the short Type.Name without namespace, so two entity classes with the same
          ' name in different namespaces make this Add throw.
          CachedEntityTypesByName.Add(TypeInfo.Name, TypeInfo)
          CachedEntityAttributesByType.Add(TypeInfo, TypeInfo.GetCustomAttribute(Of EntityAttribute))
        End If
      Next

      ' Find all entity type property fields
      For Each TypeInfo As Type In CachedEntityTypes

        ' One list is reused for every type. Clearing it is harmless because the loop below copies
        ' each entry into that type's own dictionary.
        TypePropertyFields.Clear()

        ' Only non-public instance fields are scanned; an annotated public or Shared field is
        ' ignored.
        For Each Field As Reflection.FieldInfo In TypeInfo.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
          ' Each GetCustomAttribute call builds a new attribute object, so the cached field must
          ' keep this instance, the one Initialize is called on.
          EntityPropertyAttribute = Field.GetCustomAttribute(Of EntityPropertyAttribute)
          If EntityPropertyAttribute IsNot Nothing Then

            ' Initialize the attribute to identify invalid annotations
            EntityPropertyAttribute.Initialize(Field.FieldType)

            ' The property name drops the first two characters of the field name, e.g. "m_Title"
            ' becomes "Title". A field name shorter than two characters throws.
            TypePropertyFields.Add(New EntityTypePropertyField(TypeInfo, Field.Name.Substring(2), Field, Field.FieldType, EntityPropertyAttribute))
          End If
        Next

        ' Every entity type gets an entry, even an empty one, so Validate and GetPropertyFields
        ' can index by any registered type.
        CachedEntityPropertyFields.Add(TypeInfo, New Collections.ConcurrentDictionary(Of String, EntityTypePropertyField))
        For Each Field As EntityTypePropertyField In TypePropertyFields
          ' Two fields whose names match after the two-character cut throw here on the duplicate
          ' key.
          CachedEntityPropertyFields(TypeInfo).Add(Field.Name, Field)
        Next
      Next

      ' Find all entity type child entity list fields
      For Each TypeInfo As Type In CachedEntityTypes

        ' The list is reused here as well. ToArray copies, so clearing never changes arrays
        ' already cached.
        TypeChildEntityListFields.Clear()

        For Each Field As Reflection.FieldInfo In TypeInfo.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
          ChildEntityListAttribute = Field.GetCustomAttribute(Of ChildEntityListAttribute)
          If ChildEntityListAttribute IsNot Nothing Then

            ' Initialize the attribute to identify invalid annotations
            ChildEntityListAttribute.Initialize(Field.FieldType.GenericTypeArguments.First)

            ' The field type must be a constructed generic, and its first type argument becomes
            ' the element type, e.g. List(Of Order) gives Order. A non-generic field type throws
            ' from First.
            TypeChildEntityListFields.Add(New EntityTypeChildEntityListField(TypeInfo, Field.Name.Substring(2), Field, Field.FieldType.GenericTypeArguments.First, ChildEntityListAttribute))
          End If
        Next

        ' A type without child lists gets an empty array, never a missing key.
        CachedChildEntityListFields.Add(TypeInfo, TypeChildEntityListFields.ToArray)
      Next

      ' Runs last because every check reads the caches filled above. The first broken rule throws,
      ' and the remaining rules are not checked.
      Validate()

      ' Not reached when any step above throws, so IsInitializing then stays True.
      IsInitializing = False
    End Sub

    ''' <summary>
    ''' Executes a structural validation over the data model
    ''' </summary>
    Private Shared Sub Validate()

      ' Test whether every entity is either marked being a root or component entity
      For Each TypeInfo As Type In CachedEntityTypes
        If Not IsRootEntityType(TypeInfo) AndAlso Not IsComponentEntityType(TypeInfo) Then Throw New Exception("Entity type '" & TypeInfo.Name & " is neither a root nor a component entity type.")
      Next

      ' Test whether every generic entity type is traced using an inherited entity type
      For Each TypeInfo As Type In CachedEntityTypes
        ' A generic entity type passes only when abstract, so concrete entities are non-generic
        ' subclasses of it.
        If TypeInfo.IsGenericType AndAlso Not TypeInfo.IsAbstract Then Throw New Exception("Entity type '" & TypeInfo.Name & "' must be inherited, because it is a generic type.")
      Next

      ' Test whether every entity type property with the 'EncryptedString' feature is of the data type 'String'.
      For Each TypeInfo As Type In CachedEntityTypes
        ' Indexing cannot miss: Initialize added an entry for every registered type.
        For Each Field As EntityTypePropertyField In CachedEntityPropertyFields(TypeInfo).Values
          If Field.HasFeature(EntityPropertyFeature.EncryptedString) AndAlso Field.PropertyType IsNot GetType(String) Then Throw New Exception("Property '" & Field.Name & "' of entity type '" & TypeInfo.Name & "' has feature 'EncryptedString' but is not of type 'String'.")
        Next
      Next

      ' Test whether all entity type properties of entity types are marked as references
      For Each TypeInfo As Type In CachedEntityTypes
        For Each Field As EntityTypePropertyField In CachedEntityPropertyFields(TypeInfo).Values
          ' Together with the next check, IsReference holds exactly when the property type derives
          ' from Entity.
          If IsEntityType(Field.PropertyType) AndAlso Not Field.IsReference Then Throw New Exception("Property '" & Field.Name & "' of entity type '" & TypeInfo.Name & "' has an entity type but is no reference.")
        Next
      Next

      ' Test whether all entity type properties which are marked as references have entity types
      For Each TypeInfo As Type In CachedEntityTypes
        For Each Field As EntityTypePropertyField In CachedEntityPropertyFields(TypeInfo).Values
          If Field.IsReference AndAlso Not IsEntityType(Field.PropertyType) Then Throw New Exception("Property '" & Field.Name & "' of entity type '" & TypeInfo.Name & "' is marked as reference but does not have an entity type.")
        Next
      Next

      ' Test whether all entity type properties do not reference entity types via generic linking
      For Each TypeInfo As Type In CachedEntityTypes
        For Each Field As EntityTypePropertyField In CachedEntityPropertyFields(TypeInfo).Values
          ' A reference property must point at a non-generic entity type, e.g. a closed subclass
          ' of a generic base.
          If Field.IsReference AndAlso Field.PropertyType.IsGenericType Then Throw New Exception("Property '" & Field.Name & "' of entity type '" & TypeInfo.Name & "' references a generic entity type.")
        Next
      Next

      ' Test whether all entity type properties with the CascadedDeletion feature are references
      ' and whether they are marked as such on root entities only.
      For Each TypeInfo As Type In CachedEntityTypes
        For Each Field As EntityTypePropertyField In CachedEntityPropertyFields(TypeInfo).Values
          If Field.HasFeature(EntityPropertyFeature.CascadedDeletion) Then
            If Not Field.IsReference Then Throw New Exception("Property feature 'CascadedDeletion' is only valid on reference properties.")
            ' A non-reference property is reported before a non-root owner.
            If Not IsRootEntityType(TypeInfo) Then Throw New Exception("Property feature 'CascadedDeletion' is only valid on properties of root entities.")
          End If
        Next
      Next

      ' Test whether all entity type properties with the UserInvisibleInReferencePath feature are references
      For Each TypeInfo As Type In CachedEntityTypes
        For Each Field As EntityTypePropertyField In CachedEntityPropertyFields(TypeInfo).Values
          If Field.HasFeature(EntityPropertyFeature.UserInvisibleInReferencePath) AndAlso Not Field.IsReference Then Throw New Exception("Property feature 'UserInvisibleInReferencePath' is only valid on reference properties.")
        Next
      Next

      ' Test whether all child entity lists which do not reference master entities do not support auto-deletion
      For Each TypeInfo As Type In CachedEntityTypes
        For Each Field As EntityTypeChildEntityListField In CachedChildEntityListFields(TypeInfo)
          If Field.ReferenceType <> EntityReferenceType.Master AndAlso Field.HasFeature(ChildEntityListFeature.CascadedRemoval) Then Throw New Exception("Child Entity Lists must not support auto-deletion if they reference anything other than master entities.")
        Next
      Next

      ' Test whether all entity type properties which are not on root entities are marked not indexed
      For Each TypeInfo As Type In CachedEntityTypes
        If Not IsRootEntityType(TypeInfo) Then
          For Each Field As EntityTypePropertyField In CachedEntityPropertyFields(TypeInfo).Values
            If Field.Attribute.HasFeature(EntityPropertyFeature.Indexed) Then Throw New Exception("Only entity properties of root entities may be indexed.")
          Next
        End If
      Next

      ' Test whether all root entities do not have indexed component references
      For Each TypeInfo As Type In CachedEntityTypes
        If IsRootEntityType(TypeInfo) Then
          For Each Field As EntityTypePropertyField In CachedEntityPropertyFields(TypeInfo).Values
            If Field.Attribute.IsReference AndAlso Field.Attribute.ReferenceType = EntityReferenceType.Component AndAlso Field.Attribute.HasFeature(EntityPropertyFeature.Indexed) Then Throw New Exception("Indexed entity properties cannot reference components.")
          Next
        End If
      Next

      ' Test whether all entity type child entity lists which are not on root entities are marked not indexed
      For Each TypeInfo As Type In CachedEntityTypes
        If Not IsRootEntityType(TypeInfo) Then
          For Each Field As EntityTypeChildEntityListField In CachedChildEntityListFields(TypeInfo)
            If Field.HasFeature(ChildEntityListFeature.Indexed) Then Throw New Exception("Only child entity lists of root entities may be indexed.")
          Next
        End If
      Next

      ' Test whether all indexed entity type child entity lists do not reference components
      For Each TypeInfo As Type In CachedEntityTypes
        If IsRootEntityType(TypeInfo) Then
          For Each Field As EntityTypeChildEntityListField In CachedChildEntityListFields(TypeInfo)
            If Field.HasFeature(ChildEntityListFeature.Indexed) AndAlso Field.ReferenceType = EntityReferenceType.Component Then Throw New Exception("Indexed child entity lists cannot reference components.")
          Next
        End If
      Next

    End Sub

    ''' <summary>
    ''' Returns a new instance of the entity type.
    ''' </summary>
    Friend Shared Function CreateEntity(pType As Type) As Entity
      ' Any constructor visibility is accepted, including Private. The type is not checked against
      ' the registered entity types.
      For Each CurrentConstructorInfo As Reflection.ConstructorInfo In pType.GetConstructors(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
        If CurrentConstructorInfo.GetParameters.Count = 0 Then
          ' Exceptions thrown inside the constructor arrive wrapped in TargetInvocationException.
          Return CurrentConstructorInfo.Invoke(New Object() {})
        End If
      Next
      ' A type without a parameterless constructor yields Nothing instead of an exception.
      Return Nothing
    End Function

    ''' <summary>
    ''' Returns a new instance of the entity type.
    ''' </summary>
    Friend Shared Function CreateEntity(pTypeName As String) As Entity
      ' Unlike GetTypeByName, an unknown name throws here. Lookup uses the short, case-sensitive
      ' type name.
      If Not CachedEntityTypesByName.ContainsKey(pTypeName) Then Throw New Exception("An entity type '" & pTypeName & "' does not exist.")
      Return CreateEntity(CachedEntityTypesByName(pTypeName))
    End Function

    ''' <summary>
    ''' Returns all entity types.
    ''' </summary>
    Friend Shared Function GetTypes() As IEnumerable(Of Type)
      ' Returns the cached list itself, in discovery order, not a copy.
      Return CachedEntityTypes
    End Function

    ''' <summary>
    ''' Returns an entity type by name.
    ''' </summary>
    Friend Shared Function GetTypeByName(pName As String) As Type
      ' Unknown names return Nothing; matching is case-sensitive.
      If Not CachedEntityTypesByName.ContainsKey(pName) Then Return Nothing
      Return CachedEntityTypesByName(pName)
    End Function

    ''' <summary>
    ''' Returns the entity attribute which represents the given entity type.
    ''' </summary>
    Friend Shared Function GetAttribute(pType As Type) As EntityAttribute
      ' Throws KeyNotFoundException for a type not registered as an entity.
      Return CachedEntityAttributesByType(pType)
    End Function


    ''' <summary>
    ''' Returns the underlying type which the given generic type implements.
    ''' </summary>
    Friend Shared Function GetUnderlyingType(pType As Type) As Type
      If Not pType.IsGenericType Then Return pType
      ' A constructed generic maps to its open definition, e.g. List(Of Order) to List(Of ).
      ' Non-generic types pass through unchanged.
      Return pType.GetGenericTypeDefinition
    End Function

    ''' <summary>
    ''' Returns all types assignable to the given type.
    ''' </summary>
    Friend Shared Function GetAssignableTypes(pType As Type) As IEnumerable(Of Type)
      Dim AssignableTypeList As New List(Of Type)
      For Each CurrentType As Type In GetTypes()
        ' Only registered entity types are considered. pType itself is included when registered,
        ' and abstract types are included as well.
        If pType.IsAssignableFrom(CurrentType) Then AssignableTypeList.Add(CurrentType)
      Next
      Return AssignableTypeList
    End Function

    ''' <summary>
    ''' Returns the names of all types assignable to the given type.
    ''' </summary>
    Friend Shared Function GetAssignableTypeNames(pType As Type) As String()
      Return GetAssignableTypes(pType).Select(Function(pEntityType) pEntityType.Name).ToArray
    End Function


    ''' <summary>
    ''' Returns whether the given type is derived from the entity base class.
    ''' </summary>
    Friend Shared Function IsEntityType(pType As Type) As Boolean
      ' True for Entity itself and every subclass, whether or not it carries an entity attribute.
      If GetType(Entity).IsAssignableFrom(pType) Then Return True
      Return False
    End Function

    ''' <summary>
    ''' Returns whether the given type is derived from the entity base class and the
    ''' root entity based class.
    ''' </summary>
    Friend Shared Function IsRootEntityType(pType As Type) As Boolean
      Return IsSubclassEntityType(pType, GetType(RootEntity))
    End Function

    ''' <summary>
    ''' Returns whether the given type is derived from the entity base class and the
    ''' root entity based class.
    ''' </summary>
    Friend Shared Function IsRootEntityType(pTypeName As String) As Boolean
      ' An unknown name becomes Nothing, and IsAssignableFrom(Nothing) returns False, so the
      ' result is False.
      Return IsRootEntityType(GetTypeByName(pTypeName))
    End Function

    ''' <summary>
    ''' Returns whether the given type is derived from the entity base class and the
    ''' component entity based class.
    ''' </summary>
    Friend Shared Function IsComponentEntityType(pType As Type) As Boolean
      Return IsSubclassEntityType(pType, GetType(ComponentEntity))
    End Function

    ''' <summary>
    ''' Returns whether the given entity type is derived from an entity type.
    ''' </summary>
    Friend Shared Function IsSubclassEntityType(pSubclassType As Type, pBaseType As Type) As Boolean
      ' Also true when both types are equal, so IsRootEntityType(GetType(RootEntity)) returns
      ' True.
      If pBaseType.IsAssignableFrom(pSubclassType) Then Return True
      Return False
    End Function


    ''' <summary>
    ''' Returns an entity type property field by name.
    ''' </summary>
    Friend Shared Function GetPropertyField(pType As Type, pName As String) As EntityTypePropertyField
      ' Unregistered types and unknown property names both return Nothing.
      If pType Is Nothing OrElse Not CachedEntityPropertyFields.ContainsKey(pType) Then Return Nothing
      With CachedEntityPropertyFields(pType)
        If .ContainsKey(pName) Then Return .Item(pName)
      End With
      Return Nothing
    End Function

    ''' <summary>
    ''' Returns an entity type property field by name.
    ''' </summary>
    Friend Shared Function GetPropertyField(pTypeName As String, pName As String) As EntityTypePropertyField
      Return GetPropertyField(GetTypeByName(pTypeName), pName)
    End Function

    ''' <summary>
    ''' Returns all entity type property fields of a given entity type.
    ''' </summary>
    Friend Shared Function GetPropertyFields(pType As Type) As IEnumerable(Of EntityTypePropertyField)
      ' Unlike GetPropertyField, an unregistered type throws KeyNotFoundException here.
      Return CachedEntityPropertyFields(pType).Values
    End Function

    ''' <summary>
    ''' Returns an entity type child entity list field by name.
    ''' </summary>
    Friend Shared Function GetChildEntityListField(pType As Type, pName As String) As EntityTypeChildEntityListField
      ' Linear scan where the first field with an equal name wins. An unregistered type throws
      ' KeyNotFoundException.
      For Each Field As EntityTypeChildEntityListField In CachedChildEntityListFields(pType)
        If Field.Name = pName Then Return Field
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' Returns an entity type child entity list field by name.
    ''' </summary>
    Friend Shared Function GetChildEntityListField(pTypeName As String, pName As String) As EntityTypeChildEntityListField
      Return GetChildEntityListField(GetTypeByName(pTypeName), pName)
    End Function

    ''' <summary>
    ''' Returns all entity type child entity list fields of a given entity type.
    ''' </summary>
    Friend Shared Function GetChildEntityListFields(pType As Type) As IEnumerable(Of EntityTypeChildEntityListField)
      Return CachedChildEntityListFields(pType)
    End Function

    ''' <summary>
    ''' Returns whether an entity type has a property with the given name.
    ''' </summary>
    Friend Shared Function HasProperty(pType As Type, pName As String) As Boolean
      ' Goes through GetPropertyFields, so an unregistered type throws rather than returning
      ' False.
      For Each Field As EntityTypePropertyField In GetPropertyFields(pType)
        If Field.Name = pName Then Return True
      Next
      Return False
    End Function

    ''' <summary>
    ''' Returns whether an entity type has a child entity list with the given name.
    ''' </summary>
    Friend Shared Function HasChildEntityList(pType As Type, pName As String) As Boolean
      ' Goes through GetChildEntityListFields, so an unregistered type throws rather than
      ' returning False.
      For Each Field As EntityTypeChildEntityListField In GetChildEntityListFields(pType)
        If Field.Name = pName Then Return True
      Next
      Return False
    End Function

  End Class

End Namespace
