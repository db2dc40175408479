' Holds one datasource object's identity, name, type, own container kind and parent container
' details as plain get/set properties over private fields, each tagged with EntityProperty. The
' constructor fills every property with a defined starting value.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class DatasourceObject
    Inherits ComponentEntity

    ''' <summary>
    ''' Byte-backed, so None (0) is also the value a fresh field of this type holds before any
    ''' assignment.
    ''' </summary>
    Friend Enum DatasourceObjectContainerType As Byte
      None = 0
      Sheet = 1
    End Enum
    ''' <summary>
    ''' Shares the numbering 0 and 1 with the container enum above and adds CustomFolder as 2, so a
    ''' parent may be a sheet or a custom folder.
    ''' </summary>
    Friend Enum DatasourceObjectParentContainerType As Byte
      None = 0
      Sheet = 1
      CustomFolder = 2
    End Enum

#Region " Properties "

    Private _ObjectId As String
    <EntityProperty>
    Friend Property ObjectId As String
      Get
        Return _ObjectId
      End Get
      Set(value As String)
        _ObjectId = value
      End Set
    End Property

    Private _Name As String
    <EntityProperty>
    Friend Property Name As String
      Get
        Return _Name
      End Get
      Set(value As String)
        _Name = value
      End Set
    End Property

    Private _Type As DatasourceObjectType
    <EntityProperty>
    Friend Property Type As DatasourceObjectType
      Get
        Return _Type
      End Get
      Set(value As DatasourceObjectType)
        _Type = value
      End Set
    End Property

    Private _ContainerType As DatasourceObjectContainerType
    <EntityProperty>
    Friend Property ContainerType As DatasourceObjectContainerType
      Get
        Return _ContainerType
      End Get
      Set(value As DatasourceObjectContainerType)
        _ContainerType = value
      End Set
    End Property

    Private _ParentContainerId As String
    <EntityProperty>
    Friend Property ParentContainerId As String
      Get
        Return _ParentContainerId
      End Get
      Set(value As String)
        _ParentContainerId = value
      End Set
    End Property

    Private _ParentContainerType As DatasourceObjectParentContainerType
    <EntityProperty>
    Friend Property ParentContainerType As DatasourceObjectParentContainerType
      Get
        Return _ParentContainerType
      End Get
      Set(value As DatasourceObjectParentContainerType)
        _ParentContainerType = value
      End Set
    End Property

    Private _ParentContainerName As String
    <EntityProperty>
    Friend Property ParentContainerName As String
      Get
        Return _ParentContainerName
      End Get
      Set(value As String)
        _ParentContainerName = value
      End Set
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Strings start as empty rather than Nothing, so callers reading a new entity see "" instead
    ''' of a null reference.
    ''' </summary>
    Public Sub New()
      ObjectId = String.Empty
      Name = String.Empty
      ' Nothing assigns the default value of DatasourceObjectType rather than any named member.
      Type = Nothing
      ContainerType = DatasourceObjectContainerType.None
      ParentContainerId = String.Empty
      ' None pairs with the empty ParentContainerId and ParentContainerName to mean no parent is
      ' set yet.
      ParentContainerType = DatasourceObjectParentContainerType.None
      ParentContainerName = String.Empty
    End Sub

#End Region

  End Class
End Namespace
