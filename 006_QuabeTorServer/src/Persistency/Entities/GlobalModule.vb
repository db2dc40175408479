' Persisted root entity for a named block of module code. It exposes Name and Code through the
' interop IModule interface and Name through IHaveAName.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class GlobalModule
    Inherits RootEntity
    Implements QuabeTor.Interop.IModule
    Implements IHaveAName

    Private ReadOnly Property IHaveAName_Name As String Implements IHaveAName.Name
      Get
        Return Name
      End Get
    End Property

    <EntityProperty>
    Friend Property Name As String = String.Empty Implements QuabeTor.Interop.IModule.Name

    <EntityProperty>
    Friend Property Code As String = String.Empty Implements QuabeTor.Interop.IModule.Code
  End Class
End Namespace
