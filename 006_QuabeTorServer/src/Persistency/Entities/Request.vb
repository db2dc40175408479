' Abstract base for persisted requests. It records the requesting user, the origin, a processed
' flag and a planned UTC execution time, and it requires a User. Subclasses turn the request into
' execution duty groups.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  Friend MustInherit Class Request
    Inherits RootEntity

    Friend Enum RequestOrigin As Byte
      ApiService
      HubService
      ManagementService
    End Enum

#Region "Properties"

    <EntityProperty(EntityPropertyFeature.CascadedDeletion)>
    Friend Property User As User = Nothing

    <EntityProperty()>
    Friend Property Origin As RequestOrigin = RequestOrigin.ApiService

    <EntityProperty(EntityPropertyFeature.Indexed)>
    Friend Property HasBeenProcessed As Boolean = False

    ''' <summary>
    ''' The initializer stamps the current UTC time when the entity is constructed.
    ''' </summary>
    <EntityProperty(EntityPropertyFeature.Indexed)>
    Friend Property PlannedExecutionDateTimeUtc As NeutralDateTime = DateTime.UtcNow

#End Region

#Region "Methods"

#Region "Validation"

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If Me.User Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(Me.User)))

    End Sub
#End Region

    ''' <summary>
    ''' Each subclass builds its own groups. CreateReportDocumentRequest returns one group keyed by
    ''' its Id.
    ''' </summary>
    Friend MustOverride Function GetExecutionDutyGroups() As IEnumerable(Of ExecutionDutyGroup)

#End Region

  End Class
End Namespace
