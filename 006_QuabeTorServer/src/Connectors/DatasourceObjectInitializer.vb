' Abstract contract whose subclasses carry out initialization through InitializeObject.
Namespace Connectors
    Friend MustInherit Class DatasourceObjectInitializer
        Friend MustOverride Sub InitializeObject()
    End Class

End Namespace
