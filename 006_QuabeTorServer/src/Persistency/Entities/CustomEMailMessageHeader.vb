Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities

  ''' <summary>
  ''' Represents a custom header to be specified to a custom e-mail message
  ''' </summary>
  Friend Class CustomEMailMessageHeader
    Inherits ComponentEntity

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the name of the header to be specified
    ''' </summary>
    <EntityProperty()>
    Friend Property Name As Expression = Nothing

    ''' <summary>
    ''' Gets or sets the value of the header to be specified
    ''' </summary>
    <EntityProperty()>
    Friend Property Value As Expression = Nothing

#End Region

    ''' <summary>
    ''' Name and Value are both required, but only their presence is checked. The expressions are
    ''' not evaluated here.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If Name Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Name)))

      If Value Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Value)))

    End Sub

  End Class

End Namespace
