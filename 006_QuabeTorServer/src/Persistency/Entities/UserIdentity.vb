' Pairs a user directory name with a user ID in a component entity. The parameterless constructor
' leaves both empty, and the other constructor sets both from its arguments.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class UserIdentity
    Inherits ComponentEntity


#Region "Construction"

    Public Sub New()

      MyBase.New()

    End Sub

    Friend Sub New(pUserDirectory As String,
                   pUserId As String)

      MyBase.New()

      Me.UserDirectory = pUserDirectory
      Me.UserId = pUserId

    End Sub

#End Region

#Region "Properties"

    <EntityProperty>
    Friend Property UserDirectory As String = String.Empty

    <EntityProperty>
    Friend Property UserId As String = String.Empty

#End Region

  End Class
End Namespace
