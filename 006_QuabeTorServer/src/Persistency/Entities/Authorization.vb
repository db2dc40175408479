Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  ''' <summary>
  ''' Represents an Authorization object, which identifies the relations between <see cref="Entity">
  ''' entities</see>, sub-tenants and other entities, and user containers.
  ''' </summary>
  ''' <seealso cref="EntitySubTenantAuthorization"/>
  ''' <seealso cref="AccessFilterAuthorization"/>
  ''' <seealso cref="TaskAuthorization"/>
  ''' <seealso cref="FailureNotificationAuthorization"/>
  Friend MustInherit Class Authorization
    Inherits WorkspaceEntity

#Region "Public Properties"

    ''' <summary>
    ''' Flagged for cascaded deletion together with the referenced user container.
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property UserContainer As UserContainer = Nothing

#End Region

#Region "Protected Methods"

    Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)

      ' Every authorization must reference a user container, whatever its subtype.
      If UserContainer Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(UserContainer)))
      End If

    End Sub

#End Region

  End Class
End Namespace
