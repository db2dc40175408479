' Abstract RootEntity subclass whose constructor only calls the base constructor.
Namespace Persistency
Friend MustInherit Class SingletonEntity
    Inherits RootEntity

    Protected Sub New()
        MyBase.New
    End Sub

End Class
End Namespace
