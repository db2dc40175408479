' Base for entities owned by one workspace: it stores the owner, reports it as missing during
' validation, and installs it as the thread's Workspace.Current while Validate runs.
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  Friend Class WorkspaceEntity
    Inherits RootEntity

#Region "Properties"

    Private _Workspace As Workspace = Nothing

    <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
    Friend Property Workspace As Workspace
      Get
        Return _Workspace
      End Get
      Set(ByVal pValue As Workspace)
        _Workspace = pValue
      End Set
    End Property

#End Region

    Friend NotOverridable Overrides Function Validate() As EntityValidationResult
      Dim vCurrentWorkspace As Workspace = Nothing

      vCurrentWorkspace = Workspace.Current
      ' Swapped to this entity's workspace for the base validation; Finally restores the previous
      ' value even when validation throws.
      Workspace.Current = Me.Workspace

      Try
        Return MyBase.Validate
      Finally
        Workspace.Current = vCurrentWorkspace
      End Try
    End Function

    Protected Overrides Sub CollectValidationMessages(ByVal pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If Workspace Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Workspace)))
    End Sub

  End Class
End Namespace
