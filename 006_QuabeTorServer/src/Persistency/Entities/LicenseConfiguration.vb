' Stores the activation code as a repository entity and turns it into a License, reading the first
' stored configuration on each call.
Imports QuabeTor.Server.Licensing
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Runtime

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents the licensing configuration, containing an activation key.
  ''' </summary>
  Friend Class LicenseConfiguration
    Inherits RootEntity

#Region "Public Properties"

    <EntityProperty()>
    Friend Property ActivationCode As String = String.Empty

#End Region

#Region "Public Methods"

    Friend Shared Function Read() As LicenseConfiguration

      Return RuntimeContext.Repository.QueryEntities(Of LicenseConfiguration)().FirstOrDefault()

    End Function

    Friend Shared Function GetLicense() As License

      Dim lLicense As License

      ' Any failure yields Nothing rather than an exception. This includes a missing
      ' configuration, where Read returns Nothing, and a code that License.FromActivationCode
      ' rejects.
      Try
        lLicense = License.FromActivationCode(Read().ActivationCode)
      Catch ex As Exception
        lLicense = Nothing
      End Try

      Return lLicense

    End Function

#End Region

  End Class

End Namespace
