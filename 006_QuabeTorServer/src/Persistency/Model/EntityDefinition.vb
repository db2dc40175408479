Imports System.Linq.Expressions
Imports System.Reflection

Namespace Persistency.Model
  
  ''' <summary>
  ''' Provides meta-information about a specific entity type.
  ''' </summary>
  Friend Class EntityDefinition

    Private _EntityType As Type = Nothing
    Private _AssignableEntityTypes As Type() = Nothing
    ''' <summary>
    ''' Keyed by property name. Add throws ArgumentException if two scanned properties share a name.
    ''' </summary>
    Private ReadOnly _PropertyDefinitionsByName As New Dictionary(Of String, EntityPropertyDefinition)
    Private ReadOnly _ChildEntityListDefinitionsByName As New Dictionary(Of String, ChildEntityListDefinition)
    Private _BreaksUserVisibleReferencePath As Boolean = False
    Private _EndsUserVisibleReferencePath As Boolean = False

    ''' <summary>
    ''' The entity type.
    ''' </summary>
    Friend ReadOnly Property EntityType As Type
      Get
        Return _EntityType
      End Get
    End Property

    ''' <summary>
    ''' Type name.
    ''' </summary>
    Friend ReadOnly Property EntityTypeName As String
      Get
        Return Me.EntityType.Name
      End Get
    End Property

    ''' <summary>
    ''' False for abstract types, which also never get a Constructor.
    ''' </summary>
    Friend ReadOnly Property CanBeInstantiated As Boolean
      Get
        Return Not Me.EntityType.IsAbstract
      End Get
    End Property

    ''' <summary>
    ''' All entity types assignable to entities of this type.
    ''' </summary>
    Friend ReadOnly Property AssignableEntityTypes As Type()
      Get
        Return _AssignableEntityTypes
      End Get
    End Property

    ''' <summary>
    ''' Provides access to all property definitions by name.
    ''' </summary>
    Private ReadOnly Property PropertyDefinitionsByName As Dictionary(Of String, EntityPropertyDefinition)
      Get
        Return _PropertyDefinitionsByName
      End Get
    End Property

    ''' <summary>
    ''' A specific property definition.
    ''' </summary>
    ''' <param name="pName">Value of "name".</param>
    Default Friend ReadOnly Property PropertyDefinition(pName As String) As EntityPropertyDefinition
      Get
        ' An unknown name breaks into the debugger first, then the lookup below throws
        ' KeyNotFoundException.
        If Not Me.PropertyDefinitionsByName.ContainsKey(pName) Then
          'Requested property definition is not available.
          System.Diagnostics.Debugger.Break()
        End If
        Return Me.PropertyDefinitionsByName(pName)
      End Get
    End Property

    ''' <summary>
    ''' Used to fetch all property definitions.
    ''' </summary>
    Friend ReadOnly Property PropertyDefinitions As IEnumerable(Of EntityPropertyDefinition)
      Get
        Return Me.PropertyDefinitionsByName.Values
      End Get
    End Property

    ''' <summary>
    ''' Provides access to all child entity list definitions by name.
    ''' </summary>
    Private ReadOnly Property ChildEntityListDefinitionsByName As Dictionary(Of String, ChildEntityListDefinition)
      Get
        Return _ChildEntityListDefinitionsByName
      End Get
    End Property

    ''' <summary>
    ''' A specific child entity list definition.
    ''' </summary>
    ''' <param name="pName">Value of "name".</param>
    Friend ReadOnly Property ChildEntityListDefinition(pName As String) As ChildEntityListDefinition
      Get
        ' Unlike the default indexer, an unknown name throws KeyNotFoundException without a
        ' debugger break.
        Return Me.ChildEntityListDefinitionsByName(pName)
      End Get
    End Property

    ''' <summary>
    ''' Used to fetch all child entity list definitions.
    ''' </summary>
    Friend ReadOnly Property ChildEntityListDefinitions As IEnumerable(Of ChildEntityListDefinition)
      Get
        Return Me.ChildEntityListDefinitionsByName.Values
      End Get
    End Property

    ''' <summary>
    ''' If true, the parent entity's name is not included in 
    ''' this entity's name.
    ''' </summary>
    Friend ReadOnly Property BreaksUserVisibleReferencePath As Boolean
      Get
        Return _BreaksUserVisibleReferencePath
      End Get
    End Property

    ''' <summary>
    ''' If true, this entity's name does not use its parent entity's name.
    ''' </summary>
    Friend ReadOnly Property EndsUserVisibleReferencePath As Boolean
      Get
        Return _EndsUserVisibleReferencePath
      End Get
    End Property

    ''' <summary>
    ''' Stays Nothing for abstract types and for types without a parameterless constructor.
    ''' </summary>
    Private _Constructor As Func(Of Entity) = Nothing

    Friend ReadOnly Property Constructor As Func(Of Entity)
      Get
        Return _Constructor
      End Get
    End Property

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="pTypes">The types in this namespace.</param>
    Friend Sub New(pEntityType As Type,
                   pTypes As IEnumerable(Of Type))
      MyBase.New()

      '------------------------------
      'Define if entity type has a refinement allowing a more
      'specialized behaviour.
      Dim lRefinementEntity As Expression(Of Func(Of Entity)) = Nothing

      ' Set first, because the scans below read Me.EntityType.
      Me._EntityType = pEntityType

      '------------------------------
      'Determine if this entity breaks the user visible path.
      If pEntityType.GetCustomAttribute(Of EntityAttribute) IsNot Nothing Then
        With pEntityType.GetCustomAttribute(Of EntityAttribute)
          Me._BreaksUserVisibleReferencePath = .BreaksUserVisibleReferencePath
          Me._EndsUserVisibleReferencePath = .EndsUserVisibleReferencePath
        End With
      End If

      '------------------------------
      'Find out all supported properties.

      For Each lPropertyInfo As PropertyInfo In QuabeTor.Server.Reflection.ReflectionSupporter.GetPropertyInfos(Me.EntityType, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
        If lPropertyInfo.GetCustomAttribute(Of EntityPropertyAttribute) IsNot Nothing Then
          Me.PropertyDefinitionsByName.Add(lPropertyInfo.Name,
                                           New EntityPropertyDefinition(Me, lPropertyInfo))
        End If
      Next

      '------------------------------
      'Find out all supported child entity lists.

      For Each lPropertyInfo As PropertyInfo In QuabeTor.Server.Reflection.ReflectionSupporter.GetPropertyInfos(Me.EntityType, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
        ' This is a separate pass, so a property carrying both attributes would appear in both
        ' dictionaries.
        If lPropertyInfo.GetCustomAttribute(Of ChildEntityListAttribute) IsNot Nothing Then
          Me.ChildEntityListDefinitionsByName.Add(lPropertyInfo.Name,
                                                  New ChildEntityListDefinition(Me,
                                                                                lPropertyInfo))
        End If
      Next

      '------------------------------
      'Build and store array of assignable types.
      Dim lAssignableTypes As New List(Of Type)
      ' The type itself comes first. IsSubclassOf is strict, so the type is not added again.
      lAssignableTypes.Add(pEntityType)
      ' Only types in pTypes count, indirect subclasses included. Example: with B inheriting A and
      ' C inheriting B, the array for A is {A, B, C}.
      For Each lType As Type In pTypes
        If lType.IsSubclassOf(pEntityType) Then
          lAssignableTypes.Add(lType)
        End If
      Next
      Me._AssignableEntityTypes = lAssignableTypes.ToArray
      lAssignableTypes = Nothing

      '------------------------------
      'Determine which entity type class supporting this
      'entity type, if any.
      If Not pEntityType.IsAbstract Then
        'Entity can be constructed.
        For Each lConstructorInfo As ConstructorInfo In pEntityType.GetConstructors(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
          ' Only a parameterless constructor, public or not, is compiled. A type can have at most
          ' one.
          If lConstructorInfo.GetParameters.Count = 0 Then
            ' The compiled delegate creates instances without reflection on each call. The type
            ' must derive from Entity, or Expression.Lambda throws.
            lRefinementEntity = Expression.Lambda(Of Func(Of Persistency.Entity))(Expression.[New](lConstructorInfo))
            Me._Constructor = lRefinementEntity.Compile
          End If
        Next lConstructorInfo
      End If

    End Sub

    ''' <summary>
    ''' Returns true if an entity of the given type can be assigned
    ''' to a property in an entity of the owner definition.
    ''' </summary>
    ''' <param name="pType">Type to check.</param>
    ''' <returns>Whether pType is assignable or not.</returns>
    Friend Function IsAssignable(pType As Type) As Boolean
      ' This is an exact type match, so a derived type missing from pTypes returns False.
      Return Me.AssignableEntityTypes.Contains(pType)
    End Function

    ''' <summary>
    ''' Returns true if an entity of the given type can be assigned
    ''' to a property in an entity of the owner definition.
    ''' </summary>
    ''' <param name="pEntity">Entity to check.</param>
    ''' <returns>Whether pType is assignable or not.</returns>
    Friend Function IsAssignable(pEntity As Entity) As Boolean
      ' Nothing is never assignable.
      If pEntity Is Nothing Then
        Return False
      Else
        Return Me.IsAssignable(pEntity.GetType)
      End If
    End Function

    ''' <summary>
    ''' Generic types yield their open definition, e.g. a closed List(Of String) gives List(Of T).
    ''' </summary>
    Friend Function GetUnderlyingType() As Type
      If Not Me.EntityType.IsGenericType Then
        'Entity is not generic
        Return Me.EntityType
      Else
        'Entity is generic
        Return Me.EntityType.GetGenericTypeDefinition
      End If
    End Function

    ''' <param name="pName">Value of "name".</param>
    Friend Function HasProperty(pName As String) As Boolean
      ' Only names marked with EntityPropertyAttribute are present.
      Return Me.PropertyDefinitionsByName.ContainsKey(pName)
    End Function

    ''' <summary>
    ''' False when the direct base type's definition already has a property of this name. Only that
    ''' one base is examined.
    ''' </summary>
    Friend Function IsFirstToImplementProperty(pName As String) As Boolean
      Dim lBaseClass As Type = Me.EntityType.BaseType
      If Not EntityModel.IsEntityType(lBaseClass) Then
        'Do not have a base class => Cannot check if the property is re-defined.
        Return True
      Else
        If EntityModel.GetEntityDefinition(lBaseClass).HasProperty(pName) Then
          'Re-implementing a property that already exists.
          Return False
        Else
          Return True
        End If
      End If
    End Function

    ''' <param name="pName">Value of "name".</param>
    Friend Function HasChildEntityList(pName As String) As Boolean
      Return Me.ChildEntityListDefinitionsByName.ContainsKey(pName)
    End Function

    ''' <summary>
    ''' Same rule as IsFirstToImplementProperty, applied to child entity lists.
    ''' </summary>
    Friend Function IsFirstToImplementChildList(pName As String) As Boolean
      Dim lBaseClass As Type = Me.EntityType.BaseType
      If Not EntityModel.IsEntityType(lBaseClass) Then
        'Do not have a base class => Cannot check if the property is re-defined.
        Return True
      Else
        If EntityModel.GetEntityDefinition(lBaseClass).HasChildEntityList(pName) Then
          'Re-implementing a property that already exists.
          Return False
        Else
          Return True
        End If
      End If
    End Function


  End Class

End Namespace
