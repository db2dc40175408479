Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Web

Namespace Persistency.Entities

  ''' <summary>
  '''  Represents a deployment profile
  ''' </summary>
  Friend Class DeploymentProfile
    Inherits ComponentEntity
    Implements IHaveAName

    ''' <summary>
    ''' Exposes Name through IHaveAName without adding a second Friend member. Both always return
    ''' the same value.
    ''' </summary>
    Private ReadOnly Property Iname As String Implements IHaveAName.Name
      Get
        Return Name
      End Get

    End Property
    ''' <summary>
    ''' Gets or sets the name of the DeploymentProfile.
    ''' </summary>
    ''' <value>
    ''' The name.
    ''' </value>
    <EntityProperty()>
    Friend Property Name() As String = String.Empty

    ''' <summary>
    ''' Gets or sets the protocol.
    ''' </summary>
    ''' <value>
    ''' The protocol.
    ''' </value>
    <EntityProperty()>
    Friend Property Protocol() As WebProtocol = Web.WebProtocol.Http

    ''' <summary>
    ''' Gets or sets the host.
    ''' </summary>
    ''' <value>
    ''' The host.
    ''' </value>
    <EntityProperty()>
    Friend Property Host As String = String.Empty

    ''' <summary>
    ''' Gets or sets the port.
    ''' </summary>
    ''' <value>
    ''' The port.
    ''' </value>
    <EntityProperty()>
    Friend Property Port() As Short = 14999

    ''' <summary>
    ''' Gets or sets the accessKey.
    ''' </summary>
    ''' <value>
    ''' The accessKey.
    ''' </value>
    <EntityProperty(EntityPropertyFeature.InternalSecret)>
    Friend Property AccessKey As EncryptedString = EncryptedString.FromPlainText(String.Empty)

    ''' <summary>
    ''' Only Name and Host are checked. Protocol, Port and the AccessKey, which defaults to an
    ''' encrypted empty string, pass unvalidated.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' In Visual Basic, Nothing = String.Empty is True, so a Nothing name is also rejected. A
      ' whitespace-only name passes.
      If Name = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Name)))

      If Host = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Host)))

    End Sub

  End Class

End Namespace
