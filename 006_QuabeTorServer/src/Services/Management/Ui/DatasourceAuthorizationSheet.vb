' Provides the create/edit form for one datasource authorization: its datasource, its user
' container and its permission set. It works in two modes, chosen by whether a datasource is
' passed in. With a datasource, the drop-down is hidden and a read-only field shows that
' datasource's name, and saving always writes the given datasource. Without one, the user picks
' from a drop-down of workspace datasources sorted by name. Entity values move into the controls
' in LoadEntityIntoUserInterface and back out in WriteEntityFromUserInterface.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  ''' <summary>
  ''' Describes a sheet to create/edit a datasource authorization.
  ''' </summary>
  Friend Class DatasourceAuthorizationSheet
    Inherits EntitySheet(Of DatasourceAuthorization)

    Private m_Datasource As Datasource = Nothing

#Region "Controls"

    ''' <summary>
    ''' Used only when no datasource was given; each item's tag holds the Datasource entity itself,
    ''' so selecting and reading back work on entities rather than on ids.
    ''' </summary>
    Private ReadOnly Property GeneralPage_DatasourceField As New DropDownField("[@ManagementService.Ui.DatasourceAuthorizationSheet.GeneralPage.DatasourceField.Title@]")

    ''' <summary>
    ''' Read-only display of the given datasource's name; visible only in the mode where the
    ''' drop-down is hidden.
    ''' </summary>
    Private ReadOnly Property GeneralPage_DatasourceNameField As New TextField("[@ManagementService.Ui.DatasourceAuthorizationSheet.GeneralPage.DatasourceNameField.Title@]")

    Private ReadOnly Property GeneralPage_UserContainerField As New UserContainerField("[@ManagementService.Ui.DatasourceAuthorizationSheet.GeneralPage.UserContainerField.Title@]")

    Private ReadOnly Property GeneralPage_PermissionsField As New EnumsField(Of DatasourceAuthorization.DatasourcePermission)("[@ManagementService.Ui.DatasourceAuthorizationSheet.GeneralPage.PermissionsField.Title@]")

#End Region

    ''' <summary>
    ''' The datasource given to the constructor, or Nothing when the user should choose one; the
    ''' mode checks below all test this value.
    ''' </summary>
    Private ReadOnly Property Datasource As Datasource = Nothing

#Region "Constructor"

    ''' <summary>
    ''' Creates a new instance of the <see cref="DatasourceAuthorizationSheet"/> class.
    ''' </summary>
    Friend Sub New()
      ' Passes Nothing for both the entity and the datasource, so the datasource drop-down is
      ' shown.
      Me.New(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the <see cref="DatasourceAuthorizationSheet"/> class.
    ''' </summary>
    ''' <param name="pDatasourceAuthorization">
    ''' The data source authorization to edit.
    ''' </param>
    Friend Sub New(pDatasourceAuthorization As DatasourceAuthorization)
      Me.New(pDatasourceAuthorization, Nothing)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the <see cref="DatasourceAuthorizationSheet"/> class.
    ''' </summary>
    ''' <param name="pDatasource">
    ''' The datasource of the authorization.
    ''' </param>
    Friend Sub New(pDatasource As Datasource)
      Me.New(Nothing, pDatasource)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the <see cref="DatasourceAuthorizationSheet"/> class.
    ''' </summary>
    ''' <param name="pDatasourceAuthorization">
    ''' The data source authorization to edit.
    ''' </param>
    ''' <param name="pDatasource">
    ''' The datasource of the authorization.
    ''' </param>
    Friend Sub New(pDatasourceAuthorization As DatasourceAuthorization, pDatasource As Datasource)
      MyBase.New(Symbol.Authorization, pDatasourceAuthorization)

      ' Set before Initialize, since the UI setup, supporting-data load and write-back overrides
      ' all read it.
      Me.Datasource = pDatasource

      Me.Initialize()
    End Sub

#End Region

#Region "Initialize UI"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      '
      ' General page
      '
      Dim lGeneralPageGeneralContainer = Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.DatasourceAuthorizationSheet.GeneralPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group).Components

      ' Exactly one of the drop-down and the name field ends up visible: the drop-down when
      ' Datasource is Nothing, the name field otherwise.
      If Me.Datasource IsNot Nothing Then
        Me.GeneralPage_DatasourceField.Visible = False
      End If
      lGeneralPageGeneralContainer.Add(Me.GeneralPage_DatasourceField)

      With Me.GeneralPage_DatasourceNameField
        .IsReadOnly = True
        If Me.Datasource Is Nothing Then .Visible = False
      End With
      lGeneralPageGeneralContainer.Add(Me.GeneralPage_DatasourceNameField)

      lGeneralPageGeneralContainer.Add(Me.GeneralPage_UserContainerField)

      lGeneralPageGeneralContainer.Add(Me.GeneralPage_PermissionsField)

    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(350)
    End Function

#End Region

#Region "Load supporting data"

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      ' Cleared first so that loading again does not duplicate the items.
      Me.GeneralPage_DatasourceField.Items.Clear()
      ' Each item gets the id as key, the name as caption and the entity as tag.
      For Each lDatasource In Data.WorkspaceContext.GetDatasources.OrderBy(Function(qDatasource) qDatasource.Name)
        Me.GeneralPage_DatasourceField.Items.Add(New DropDownInput.DropDownItem(lDatasource.Id.ToString, lDatasource.Name, lDatasource))
      Next

      If Me.Datasource IsNot Nothing Then
        Me.GeneralPage_DatasourceNameField.Text = Me.Datasource.Name
      End If
    End Sub

#End Region

#Region "Data <-> UI"

    Protected Overrides Sub LoadEntityIntoUserInterface()
      ' Runs in both modes; in the given-datasource mode the selection lands in a hidden control
      ' and is ignored on save.
      Me.GeneralPage_DatasourceField.SelectItemByTag(Me.Entity.Datasource)
      Me.GeneralPage_UserContainerField.Value = Me.Entity.UserContainer
      Me.GeneralPage_PermissionsField.Values = Me.Entity.Permissions
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' A given datasource overrides whatever the drop-down holds; otherwise the selected tag is
      ' used, with Nothing passed as the default.
      Me.Entity.Datasource = If(Me.Datasource Is Nothing, Me.GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)(Nothing), Me.Datasource)
      ' DirectCast throws if the field's value is not a UserContainer.
      Me.Entity.UserContainer = DirectCast(Me.GeneralPage_UserContainerField.Value, UserContainer)
      Me.Entity.Permissions = Me.GeneralPage_PermissionsField.Values

    End Sub

#End Region

  End Class

End Namespace
