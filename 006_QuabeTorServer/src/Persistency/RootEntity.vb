' Abstract base for top-level entities, carrying a version Guid and collecting every reference
' path that other root entities hold to this one.
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency
Friend MustInherit Class RootEntity
    Inherits Entity

    ''' <summary>
    ''' Each new instance starts with a fresh random Guid.
    ''' </summary>
    <Model.EntityProperty()>
    Friend Property Version As Guid = Guid.NewGuid()

    Friend Function GetReferencePaths() As IEnumerable(Of EntityReferencePath)
        Dim lReferencePaths As New List(Of EntityReferencePath)
        ' The repository supplies the referencing roots. Each reference they hold to this entity
        ' adds one path, so the list is flat and empty if nothing refers here.
        For Each lEntity As Entity In RuntimeContext.Repository.GetReferencingRootEntities(Me)
            For Each lEntityReference As EntityReference In lEntity.GetReferences(Me)
                lReferencePaths.Add(lEntityReference.Path)
            Next
        Next
        Return lReferencePaths
    End Function

    Protected Overridable Sub OnBeforePersist()
        'Do nothing by default
    End Sub

End Class
End Namespace
