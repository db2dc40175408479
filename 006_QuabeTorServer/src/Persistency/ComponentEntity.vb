' Abstract Entity subclass that isn't a RootEntity; its protected constructor allows only
' subclassing.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime

Namespace Persistency
Friend MustInherit Class ComponentEntity
    Inherits Entity

    Protected Sub New()
        MyBase.New()
    End Sub

End Class

End Namespace
