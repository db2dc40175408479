' Edits a workspace authorization, which assigns a user container a set of workspace permissions
' within one workspace. The workspace is kept in its own field rather than read from the entity,
' so a sheet for a new authorization still knows its target; the third constructor takes it from
' the existing authorization. LoadSupportingData shows the workspace name in a read-only field,
' and WriteEntityFromUserInterface assigns that workspace to the entity together with the chosen
' container and permissions.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
Friend Class WorkspaceAuthorizationSheet
  Inherits EntitySheet(Of Persistency.Entities.WorkspaceAuthorization)

#Region "Construtors"
  Friend Sub New(ByVal pWorkspaceAuthorization As Persistency.Entities.WorkspaceAuthorization, ByVal pWorkspace As Persistency.Entities.Workspace)
    MyBase.New(Symbol.Authorization, pWorkspaceAuthorization)

    ' Set before Initialize, since LoadSupportingData reads Workspace.Name and would fail on a
    ' workspace that had not yet been assigned.
    Me._Workspace = pWorkspace

    Me.Initialize()
  End Sub
  Friend Sub New(ByVal pWorkspace As Persistency.Entities.Workspace)
    ' Form for creating an authorization inside a given workspace; no entity is passed.
    Me.New(Nothing, pWorkspace)
  End Sub
  Friend Sub New(ByVal pWorkspaceAuthorization As Persistency.Entities.WorkspaceAuthorization)
    ' pWorkspaceAuthorization is dereferenced here, so this form needs an existing authorization.
    Me.New(pWorkspaceAuthorization, pWorkspaceAuthorization.Workspace)
  End Sub
#End Region

#Region "Methods"
  Protected Overrides Sub InitializeUi()
    MyBase.InitializeUi()

    With Me.Pages.AddItem(New SheetPage("[@ManagementService.Ui.WorkspaceAuthorizationSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
      ' The workspace is fixed by the constructor, so its field only displays the name and cannot
      ' be edited.
      Me.GeneralPage_WorkspaceField.IsReadOnly = True : .Add(Me.GeneralPage_WorkspaceField)
      .Add(Me.GeneralPage_UserContainerField)
      .Add(Me.GeneralPage_PermissionsField)
    End With
  End Sub
  Friend Overrides Function GetWindowWidth() As ComponentLength
    Return ComponentLength.FromAbsolute(750)
  End Function
  Friend Overrides Function GetWindowHeight() As ComponentLength
    Return ComponentLength.FromAbsolute(450)
  End Function

  Protected Overrides Sub LoadSupportingData()
    MyBase.LoadSupportingData()

    ' Requires a non-null workspace, which each constructor path supplies.
    Me.GeneralPage_WorkspaceField.Text = Me.Workspace.Name
  End Sub
  Protected Overrides Sub LoadEntityIntoUserInterface()
    Me.GeneralPage_UserContainerField.Value = Me.Entity.UserContainer
    Me.GeneralPage_PermissionsField.Values = Me.Entity.Permissions
  End Sub
  Protected Overrides Sub WriteEntityFromUserInterface()
    ' The workspace is written on every save, which links a newly created authorization to the
    ' sheet's workspace.
    Me.Entity.Workspace = Me.Workspace
    ' The field's value is cast to UserContainer before it is stored on the entity.
    Me.Entity.UserContainer = CType(Me.GeneralPage_UserContainerField.Value, Persistency.Entities.UserContainer)
    Me.Entity.Permissions = Me.GeneralPage_PermissionsField.Values
  End Sub
#End Region

  Private m_Workspace As Persistency.Entities.Workspace = Nothing

#Region "GeneralPage"
  Private _GeneralPage_WorkspaceField As New TextField("[@ManagementService.Ui.WorkspaceAuthorizationSheet.GeneralPage.WorkspaceField.Title@]")
  Private ReadOnly Property GeneralPage_WorkspaceField As TextField
    Get
      Return Me._GeneralPage_WorkspaceField
    End Get
  End Property
  Private _GeneralPage_UserContainerField As New UserContainerField("[@ManagementService.Ui.WorkspaceAuthorizationSheet.GeneralPage.UserContainerField.Title@]")
  Private ReadOnly Property GeneralPage_UserContainerField As UserContainerField
    Get
      Return Me._GeneralPage_UserContainerField
    End Get
  End Property
  Private _GeneralPage_PermissionsField As New EnumsField(Of Persistency.Entities.WorkspaceAuthorization.WorkspacePermission)("[@ManagementService.Ui.WorkspaceAuthorizationSheet.GeneralPage.PermissionsField.Title@]")
  Private ReadOnly Property GeneralPage_PermissionsField As EnumsField(Of Persistency.Entities.WorkspaceAuthorization.WorkspacePermission)
    Get
      Return Me._GeneralPage_PermissionsField
    End Get
  End Property
#End Region

#Region "SupportingData"
  Private _Workspace As Persistency.Entities.Workspace = Nothing
  Private ReadOnly Property Workspace As Persistency.Entities.Workspace
    Get
      Return Me._Workspace
    End Get
  End Property
#End Region
End Class
End Namespace
