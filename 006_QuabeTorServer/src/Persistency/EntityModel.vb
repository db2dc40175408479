Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports QuabeTor.Server.Data

Namespace Persistency

#Region "Attributes"
  ''' <summary>
  ''' Contains information about an entity class.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Class, Inherited:=True, AllowMultiple:=False)>
  Public Class EntityAttribute
    Inherits System.Attribute

    ''' <summary>
    ''' The two flags are independent. Both are fixed here and cannot change afterwards.
    ''' </summary>
    Public Sub New(pBreaksUserVisibleReferencePath As Boolean,
                   pEndsUserVisibleReferencePath As Boolean)
      '
      _BreaksUserVisibleReferencePath = pBreaksUserVisibleReferencePath
      _EndsUserVisibleReferencePath = pEndsUserVisibleReferencePath
    End Sub

    Private _BreaksUserVisibleReferencePath As Boolean = False
    ''' <summary>
    ''' Determines whether entities of the entity class represent points at which
    ''' the user visible reference path breaks. Example: A user makes a connection
    ''' to a host. He picks a site to take the connection configuration from. The
    ''' site then only provides a blueprint of the connection. The site represents
    ''' a point, at which the user visible reference path breaks and is branched to
    ''' the indirect site reference path.
    ''' </summary>
    Friend ReadOnly Property BreaksUserVisibleReferencePath As Boolean
      Get
        Return _BreaksUserVisibleReferencePath
      End Get
    End Property

    Private _EndsUserVisibleReferencePath As Boolean = False
    ''' <summary>
    ''' Determines whether entities of the entity class represent points at which
    ''' the user visible reference path ends.
    ''' </summary>
    Friend ReadOnly Property EndsUserVisibleReferencePath As Boolean
      Get
        Return _EndsUserVisibleReferencePath
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Contains information about a child entity list (one-to-many) reference to another
  ''' entity, both references or both components.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Field, Inherited:=True, AllowMultiple:=False)>
  Friend Class ChildEntityListAttribute
    Inherits Attribute

#Region "Construction and Destruction"
    ''' <summary>
    ''' Array.AsReadOnly wraps the passed array rather than copying it. With no features the
    ''' collection is empty and HasFeature returns False.
    ''' </summary>
    Public Sub New(ParamArray pFeatures() As ChildEntityListFeature)
      ' Initialize properties.
      _Features = Array.AsReadOnly(pFeatures)
    End Sub

    ''' <summary>
    ''' Throws unless EntityModel is initializing. Type and ReferenceType stay at their defaults
    ''' until this runs.
    ''' </summary>
    Friend Sub Initialize(pType As Type)
      '
      ' Check whether the entity model is initializing. Otherwise it might somehow
      ' be intended that this method is called.
      If Not EntityModel.IsInitializing Then Throw New Exception("Child entity list attributes can only be initialized during the initialization of the entity model.")
      '
      ' Set the type and determine the reference type.
      Type = pType
      If EntityModel.IsRootEntityType(pType) Then ReferenceType = EntityReferenceType.Root
      ' Checked after the root test, so Component wins if both tests are true. If neither is true,
      ' ReferenceType keeps its Root default.
      If EntityModel.IsComponentEntityType(pType) Then ReferenceType = EntityReferenceType.Component
    End Sub

#End Region

#Region "Properties"
    Private m_Type As Type = Nothing
    ''' <summary>
    ''' The type of the child entity list.
    ''' </summary>
    Friend Property Type As Type
      Get
        Return m_Type
      End Get
      Private Set(ByVal value As Type)
        m_Type = value
      End Set
    End Property

    Private m_ReferenceType As EntityReferenceType = EntityReferenceType.Root
    ''' <summary>
    ''' The reference type of the child entity list.
    ''' </summary>
    Friend Property ReferenceType As EntityReferenceType
      Get
        Return m_ReferenceType
      End Get
      Private Set(ByVal value As EntityReferenceType)
        m_ReferenceType = value
      End Set
    End Property

    Private _Features As ReadOnlyCollection(Of ChildEntityListFeature) = Nothing
    ''' <summary>
    ''' The features of the child entity list.
    ''' </summary>
    Friend ReadOnly Property Features As ReadOnlyCollection(Of ChildEntityListFeature)
      Get
        Return _Features
      End Get
    End Property

#End Region

#Region "Methods"
    Friend Function HasFeature(pFeature As ChildEntityListFeature) As Boolean
      Return Features.Contains(pFeature)
    End Function
#End Region

  End Class

  ''' <summary>
  ''' Contains information about a property or reference of an entity.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Field, Inherited:=True, AllowMultiple:=False)>
  Friend Class EntityPropertyAttribute
    Inherits Attribute

#Region "Construction and Destruction"
    ''' <summary>
    ''' Same as the child list attribute: the features are wrapped read-only, and an empty list
    ''' means no feature is present.
    ''' </summary>
    Public Sub New(ParamArray pFeatures() As EntityPropertyFeature)
      ' Initialize properties.
      _Features = Array.AsReadOnly(pFeatures)
    End Sub

    ''' <summary>
    ''' Only callable while EntityModel is initializing. Before that, Type is Nothing and
    ''' ReferenceType is Root.
    ''' </summary>
    Friend Sub Initialize(pType As Type)
      '
      ' Check whether the entity model is initializing. Otherwise it might somehow
      ' be intended that this method is called.
      If Not EntityModel.IsInitializing Then Throw New Exception("Entity property attributes can only be initialized during the initialization of the entity model.")
      '
      ' Set the type and determine the reference type.
      Type = pType
      If EntityModel.IsRootEntityType(pType) Then ReferenceType = EntityReferenceType.Root
      ' Same order as the child list attribute: Component overrides Root, and Root remains when
      ' the type is neither.
      If EntityModel.IsComponentEntityType(pType) Then ReferenceType = EntityReferenceType.Component
    End Sub

#End Region

#Region "Properties"
    Private m_Type As Type = Nothing
    ''' <summary>
    ''' The type of the entity property.
    ''' </summary>
    Friend Property Type As Type
      Get
        Return m_Type
      End Get
      Private Set(ByVal value As Type)
        m_Type = value
      End Set
    End Property

    ''' <summary>
    ''' Depends on Type, which only Initialize sets. Read this only after initialization.
    ''' </summary>
    Friend ReadOnly Property IsReference As Boolean
      Get
        If EntityModel.IsEntityType(Type) Then Return True
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Root is also the value for properties that are not references, so check IsReference before
    ''' relying on this.
    ''' </summary>
    Private m_ReferenceType As EntityReferenceType = EntityReferenceType.Root
    ''' <summary>
    ''' The reference type of the entity property.
    ''' </summary>
    Friend Property ReferenceType As EntityReferenceType
      Get
        Return m_ReferenceType
      End Get
      Private Set(ByVal value As EntityReferenceType)
        m_ReferenceType = value
      End Set
    End Property

    Private _Features As ReadOnlyCollection(Of EntityPropertyFeature) = Nothing
    ''' <summary>
    ''' The features of the entity property.
    ''' </summary>
    Friend ReadOnly Property Features As ReadOnlyCollection(Of EntityPropertyFeature)
      Get
        Return _Features
      End Get
    End Property

#End Region

#Region "Methods"
    Friend Function HasFeature(pFeature As EntityPropertyFeature) As Boolean
      Return Features.Contains(pFeature)
    End Function
#End Region

  End Class
#End Region

End Namespace
