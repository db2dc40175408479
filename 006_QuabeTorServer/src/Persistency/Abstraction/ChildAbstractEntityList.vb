' Pairs a name with an entity list whose kind, component or root, is chosen once at construction;
' both the name and the list are exposed read-only.
Namespace Persistency.Abstraction
  
  Friend Class ChildAbstractEntityList

    Private _Name As String = String.Empty
    Private _Entities As IAbstractEntityList = Nothing

    Friend ReadOnly Property Name As String
      Get
        Return _Name
      End Get
    End Property

    Friend ReadOnly Property Entities As IAbstractEntityList
      Get
        Return _Entities
      End Get
    End Property

    Friend Sub New(pName As String, pContainsRootEntities As Boolean)
      _Name = pName
      ' False selects a component list and True a root list; callers see it only as
      ' IAbstractEntityList.
      _Entities = If(Not pContainsRootEntities,
                       New AbstractComponentEntityList,
                       New AbstractRootEntityList)
    End Sub

  End Class

End Namespace
