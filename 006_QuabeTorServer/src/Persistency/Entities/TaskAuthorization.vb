' Persisted authorization that grants permissions on one task. The task reference is indexed and
' marked for cascaded deletion. Validation rejects a grant that has no task or no permissions.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class TaskAuthorization
    Inherits Authorization

    Friend Enum TaskPermission As Byte
      Execute = 0
    End Enum

#Region "Properties"

#Region "Persisted"

#Region "Task"
    <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
    Friend Property Task As Task = Nothing
#End Region

#Region "Permissions"
    <EntityProperty()>
    Friend Property Permissions As TaskPermission() = {}
#End Region

#End Region

#Region "Not Persisted"

#End Region

#End Region

    ''' <summary>
    ''' The base class adds its messages first. The two checks run independently, so one result can
    ''' report both empty properties.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(pResult As Server.Persistency.Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If Task Is Nothing Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Task)))
      End If

      If Permissions.Count = 0 Then
        pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Permissions)))
      End If
    End Sub

  End Class
End Namespace
