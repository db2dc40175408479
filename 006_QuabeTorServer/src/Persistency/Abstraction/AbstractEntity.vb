#Region "Imports directives"
Imports System.Runtime.CompilerServices
#End Region

Namespace Persistency.Abstraction
  ''' <summary>
  ''' The basic type used to describe an entity, independently from the underlying type system.
  ''' </summary>
  Friend MustInherit Class AbstractEntity

#Region "Public properties"
    ''' <summary>
    ''' The typename of the Entity.
    ''' </summary>
    Friend Property EntityTypeName As String = String.Empty

    ''' <summary>
    ''' An ID that uniquely identifies the entity.
    ''' </summary>
    Friend Property Id As Guid
      Get
        ' The Id lives in the property bag under "Id", so removing that property makes this getter
        ' throw KeyNotFoundException.
        Return GetPropertyValueAs(Of Guid)(NameOf(Id))
      End Get
      Set(value As Guid)
        SetPropertyValue(NameOf(Id), value)
      End Set
    End Property
#End Region

#Region "Private properties"
    ''' <summary>
    ''' The properties of the Entity.
    ''' </summary>
    Private ReadOnly Property PropertiesByName As New Dictionary(Of String, AbstractEntityProperty)

    ''' <summary>
    ''' The child entity lists.
    ''' </summary>
    Private ReadOnly Property ChildEntityListsByName As New Dictionary(Of String, ChildAbstractEntityList)
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Creates a new AbstractEntity instance.
    ''' </summary>
    Friend Sub New(ByVal pEntityTypeName As String)

      Me.EntityTypeName = pEntityTypeName
      Me.Id = Guid.NewGuid

    End Sub
#End Region

#Region "Friend methods"
    ''' <summary>
    ''' Gets all the references present in the current instance.
    ''' </summary>
    Friend Function GetReferences() As IEnumerable(Of AbstractEntityReference)
      Dim lReferences As New List(Of AbstractEntityReference)

      ' One reference per property that holds an entity. Component entities are descended
      ' recursively, and their own references name the component as ReferencingEntity. Other
      ' referenced entities are not descended.
      For Each lEntityProperty As AbstractEntityProperty In GetProperties()
        If lEntityProperty.Value IsNot Nothing AndAlso
           TypeOf lEntityProperty.Value Is AbstractEntity Then
          Call lReferences.Add(New AbstractEntityReference(Me, CType(lEntityProperty.Value, AbstractEntity), lEntityProperty))

          If TypeOf lEntityProperty.Value Is AbstractComponentEntity Then
            Call lReferences.AddRange(CType(lEntityProperty.Value, AbstractComponentEntity).GetReferences)
          End If
        End If
      Next

      For Each lEntityList As ChildAbstractEntityList In GetChildEntityLists()
        For Each lChildEntity As AbstractEntity In lEntityList.Entities
          If lChildEntity IsNot Nothing Then
            ' Nothing entries in child lists are skipped, so every returned reference has a
            ' non-null ReferencedEntity.
            Call lReferences.Add(New AbstractEntityReference(Me, lChildEntity, lEntityList))

            If TypeOf lChildEntity Is AbstractComponentEntity Then
              Call lReferences.AddRange(CType(lChildEntity, AbstractComponentEntity).GetReferences)
            End If
          End If
        Next
      Next

      Return lReferences
    End Function

    ''' <summary>
    ''' Gets all the references present in the current instance, for a specified referenced Entity.
    ''' </summary>
    Friend Function GetReferences(ByVal pReferencedEntity As AbstractEntity) As IEnumerable(Of AbstractEntityReference)
      Dim lReferences As New List(Of AbstractEntityReference)

      For Each lEntityReference As AbstractEntityReference In GetReferences()
        ' Matching is by Id, not by object identity, so a clone of the referenced entity also
        ' matches.
        If lEntityReference.ReferencedEntity.Id = pReferencedEntity.Id Then
          Call lReferences.Add(lEntityReference)
        End If
      Next

      Return lReferences
    End Function

#Region "Properties"
    ''' <summary>
    ''' Indicates whether or not the Entity has a specified property.
    ''' </summary>
    Friend Function HasProperty(ByVal pName As String) As Boolean

      Return PropertiesByName.ContainsKey(pName)

    End Function

    ''' <summary>
    ''' Gets a property of the Entity.
    ''' </summary>
    Friend Function GetProperty(ByVal pName As String) As AbstractEntityProperty

      ' Throws KeyNotFoundException for an unknown name; check HasProperty first.
      Return PropertiesByName.Item(pName)

    End Function

    ''' <summary>
    ''' Gets the value of a specified property of the Entity.
    ''' </summary>
    Friend Function GetPropertyValue(ByVal pName As String) As Object

      Return GetProperty(pName).Value

    End Function
    Friend Function GetPropertyValueAs(Of T)(ByVal pName As String) As T

      Return GetPropertyValue(pName)

    End Function

    ''' <summary>
    ''' Gets the properties of the Entity.
    ''' </summary>
    Friend Function GetProperties() As IEnumerable(Of AbstractEntityProperty)

      Return PropertiesByName.Values

    End Function

    ''' <summary>
    ''' Sets a property of the current instance.
    ''' </summary>
    Friend Sub SetProperty(ByVal pProperty As AbstractEntityProperty)
      ' Only the name and value are taken; the passed object is not stored.
      SetPropertyValue(pProperty.Name, pProperty.Value)
    End Sub

    ''' <summary>
    ''' Sets the value of a property of the Entity.
    ''' </summary>
    Friend Sub SetPropertyValue(ByVal pName As String, ByVal pValue As Object)

      ' The property object is replaced rather than updated, so references built earlier keep the
      ' old property object and no longer see new values.
      If PropertiesByName.ContainsKey(pName) Then Call PropertiesByName.Remove(pName)
      Call PropertiesByName.Add(pName, New AbstractEntityProperty(pName, pValue))

    End Sub

    ''' <summary>
    ''' Removes a property from the Entity.
    ''' </summary>
    Friend Sub RemoveProperty(ByVal pName As String)

      Call PropertiesByName.Remove(pName)

    End Sub
#End Region

#Region "Child entity lists"
    ''' <summary>
    ''' Indicates whether or not the Entity has a specified child entity list.
    ''' </summary>
    Friend Function HasChildEntityList(ByVal pName) As Boolean

      Return ChildEntityListsByName.ContainsKey(pName)

    End Function

    ''' <summary>
    ''' Gets a child entity list of the Entity.
    ''' </summary>
    Friend Function GetChildEntityList(ByVal pName As String) As ChildAbstractEntityList

      Return ChildEntityListsByName.Item(pName)

    End Function

    ''' <summary>
    ''' Gets the child entity lists of the Entity.
    ''' </summary>
    Friend Function GetChildEntityLists() As IEnumerable(Of ChildAbstractEntityList)

      Return ChildEntityListsByName.Values

    End Function

    ''' <summary>
    ''' Sets a child entity list of the Entity.
    ''' </summary>
    Friend Sub SetChildEntityList(ByVal pChildEntityList As ChildAbstractEntityList)

      If ChildEntityListsByName.ContainsKey(pChildEntityList.Name) Then Call ChildEntityListsByName.Remove(pChildEntityList.Name)
      ' The passed list object itself is stored, replacing any list of the same name.
      Call ChildEntityListsByName.Add(pChildEntityList.Name, pChildEntityList)

    End Sub

    ''' <summary>
    ''' Removes a child entity list from the Entity.
    ''' </summary>
    Friend Sub RemoveChildEntityList(ByVal pName As String)

      Call ChildEntityListsByName.Remove(pName)

    End Sub
#End Region
#End Region

  End Class

End Namespace
