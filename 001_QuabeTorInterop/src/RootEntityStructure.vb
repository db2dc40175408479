''' <summary>
''' Is the root of all entity types. Root entities have versions and can be stored independently.
''' </summary>
Public MustInherit Class RootEntityStructure
    Inherits EntityStructure

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' A fresh Guid is generated per instance, so every new root entity starts with its own
    ''' version.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property Version As Guid = Guid.NewGuid()
End Class
