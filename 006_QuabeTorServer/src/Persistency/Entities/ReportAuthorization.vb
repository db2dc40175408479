' Stores one report together with the set of permissions granted on it, and rejects the entity
' when either is missing. The report link is indexed and marked for cascaded deletion, and the
' permission array starts empty.
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities

  Friend Class ReportAuthorization : Inherits Authorization

    Friend Enum ReportPermission As Byte

      Request

      Subscribe

    End Enum

#Region "Properties"

    <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
    Friend Property Report As Report = Nothing

    <EntityProperty>
    Friend Property Permissions As ReportPermission() = {}

#End Region

#Region "Validation"

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)

      ' Base messages come first, so inherited checks are listed before these; the default empty
      ' permission array and a missing report each add one message.
      MyBase.CollectValidationMessages(pResult)

      If (Me.Report Is Nothing) Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Report)))
      End If

      If (Me.Permissions.Count() = 0) Then
        pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.Permissions)))
      End If

    End Sub

#End Region

  End Class

End Namespace
