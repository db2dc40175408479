' Pairs a child-list definition with its owning entity, reading the list object off the owner by
' reflection once at construction, so Name, Entities and feature checks all come from that pair.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency
Friend Class ChildEntityList

    Friend ReadOnly Property Definition As ChildEntityListDefinition = Nothing
    Private ReadOnly Property Owner As Entity = Nothing
    Friend ReadOnly Property Name As String
        Get
            Return Definition.Name
        End Get
    End Property
    Friend ReadOnly Property Entities As IEntityList = Nothing

    Friend Sub New(pDefinition As ChildEntityListDefinition, pOwner As Entity)
        Definition = pDefinition
        Owner = pOwner
        ' Read once here, so later reassignment of the owner's property is not seen; the cast
        ' fails if the value isn't an IEntityList.
        Entities = CType(Definition.PropertyInfo.GetValue(Owner), IEntityList)
    End Sub

    Friend Function HasFeature(pFeature As ChildEntityListFeature) As Boolean
        Return Definition.Features.Contains(pFeature)
    End Function

End Class
End Namespace
