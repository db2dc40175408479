Imports System.Reflection

Namespace Persistency.Model
  
  ''' <summary>
  ''' Provides meta-information about a specific child entity list in a given entity.
  ''' </summary>
  Friend Class ChildEntityListDefinition

    Private _OwnerDefinition As EntityDefinition = Nothing
    Private _PropertyInfo As System.Reflection.PropertyInfo = Nothing
    Private _ChildEntityType As Type = Nothing
    Private _ReferenceType As EntityReferenceType = EntityReferenceType.Root
    Private _Features As ChildEntityListFeature() = Nothing

    Friend ReadOnly Property Name As String
      Get
        ' The property name doubles as the key under which the owner stores this definition.
        Return Me.PropertyInfo.Name
      End Get
    End Property

    ''' <summary>
    ''' The definition of the entity type to which this child list belongs.
    ''' </summary>
    Friend ReadOnly Property OwnerDefinition As EntityDefinition
      Get
        Return _OwnerDefinition
      End Get
    End Property

    ''' <summary>
    ''' Property info.
    ''' </summary>
    Friend ReadOnly Property PropertyInfo As System.Reflection.PropertyInfo
      Get
        Return _PropertyInfo
      End Get
    End Property

    ''' <summary>
    ''' The type of child objects.
    ''' </summary>
    Friend ReadOnly Property ChildEntityType As Type
      Get
        Return _ChildEntityType
      End Get
    End Property

    ''' <summary>
    ''' The way this entities of the given type can or must be referenced by user actions.
    ''' </summary>
    Friend ReadOnly Property ReferenceType As EntityReferenceType
      Get
        Return _ReferenceType
      End Get
    End Property

    Friend ReadOnly Property Features As ChildEntityListFeature()
      Get
        Return _Features
      End Get
    End Property
    
    Friend Sub New(pOwnerDefinition As EntityDefinition,
                   pPropertyInfo As System.Reflection.PropertyInfo)
      MyBase.New
      _OwnerDefinition = pOwnerDefinition
      _PropertyInfo = pPropertyInfo
      ' The property type must be generic, and its first type argument is the child type. A
      ' non-generic type makes First throw.
      _ChildEntityType = pPropertyInfo.PropertyType.GenericTypeArguments.First
      ' Root or component referencing follows from the child type alone, not from the attribute.
      _ReferenceType = If(EntityModel.IsRootEntityType(Me.ChildEntityType),
                          EntityReferenceType.Root,
                          EntityReferenceType.Component)
      ' The property must carry ChildEntityListAttribute. EntityDefinition only creates
      ' definitions for such properties.
      Dim lChildEntityListAttribute As ChildEntityListAttribute = Me.PropertyInfo.GetCustomAttribute(Of ChildEntityListAttribute)
      _Features = lChildEntityListAttribute.Features
      lChildEntityListAttribute = Nothing
    End Sub

  End Class

End Namespace
