' Ties the shared entity list sheet to the hub by always passing HubService.EntityWindowManager to
' the base class, so hub list sheets supply only a symbol and a title.
Imports QuabeTor.Server.Messaging
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Query
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.Sheet

Namespace Services.Hub.Ui
    Friend MustInherit Class EntityListSheet(Of T As Persistency.RootEntity)
        Inherits Global.QuabeTor.Server.Ui.EntityListSheet(Of T)

#Region "CONSTRUCTORS"
        Friend Sub New(pSymbol As Symbol, pTitle As String)
            MyBase.New(pSymbol, pTitle, HubService.EntityWindowManager)
        End Sub
#End Region

    End Class
End Namespace
