' Binds one datasource to a list of permissions and adds checks to the inherited validation. An
' authorization without a datasource, or with an empty permission list, is reported as invalid.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
Friend Class DatasourceAuthorization
   Inherits Authorization

#Region "Properties"
   ''' <summary>
   ''' Gets or sets the datasource this authorization refers to.
   ''' </summary>
   <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)> _
   Friend Property Datasource As Datasource = Nothing

   ''' <summary>
   ''' Gets or sets the permissions this authorization allows.
   ''' </summary>
   <EntityProperty()> _
   Friend Property Permissions As DatasourcePermission() = {}
#End Region

#Region "Methods"
#Region "Inherited methods"
   Protected Overrides Sub CollectValidationMessages(pResult As Validation.EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      ' Both checks run independently, so an authorization with neither a datasource nor a
      ' permission collects two messages. A new instance starts with an empty Permissions array
      ' and fails here until a permission is added.
      If (Me.Datasource Is Nothing) Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Datasource"))
      If (Me.Permissions.Count() = 0) Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage("Permissions"))
   End Sub
#End Region
#End Region

#Region "Nested types"
   ''' <summary>
   ''' The explicit values keep each permission's number fixed even if members are reordered or new
   ''' ones are added between them.
   ''' </summary>
   Friend Enum DatasourcePermission As Byte
      RequestDatasourceObject = 0
      SubscribeToDatasourceObject = 1
      UseAlerting = 2
   End Enum
#End Region
End Class
End Namespace
