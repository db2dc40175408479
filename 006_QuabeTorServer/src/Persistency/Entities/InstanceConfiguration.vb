Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  ''' <summary>
  ''' Data object containing instance configuration
  ''' </summary>
  Class InstanceConfiguration

    Inherits SingletonEntity

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of <see cref="InstanceConfiguration"/>.
    ''' </summary>
    Public Sub New()
      ' A new configuration defaults to the on-premise edition with an encrypted empty password.
      Me.Edition = Edition.OnPremise
      Me.SaasAdminPassword = EncryptedString.FromPlainText(String.Empty)
    End Sub

#End Region

#Region "State"

    ''' <summary>
    ''' Gets or sets the edition currently running.
    ''' </summary>
    <EntityProperty()>
    Friend Property Edition As Edition

    ''' <summary>
    ''' Gets or sets the SaaS admin password.
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property SaasAdminPassword As EncryptedString

#End Region

    ''' <summary>
    ''' Returns the first stored configuration, or Nothing when none exists, so callers must handle
    ''' Nothing.
    ''' </summary>
    Friend Shared Function Read() As InstanceConfiguration

      Return Runtime.RuntimeContext.Repository.QueryEntities(Of InstanceConfiguration)().FirstOrDefault()

    End Function

  End Class

End Namespace
