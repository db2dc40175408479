' Edits an alert entity on three sheet pages: general settings, filters and execution plan.
' InitializeUi builds the pages and wires the field handlers, LoadSupportingData fills the
' datasource drop-down according to the service handling the request, and
' LoadEntityIntoUserInterface and WriteEntityFromUserInterface copy values between the entity and
' the fields. The selected datasource drives the cycle field list and the datasource of the
' filters editor. MaySetUser decides whether the owning user can be chosen or is fixed to the
' current user.
Namespace Ui
Friend Class AlertSheet
  Inherits EntitySheet(Of Persistency.Entities.Alert)

  ''' <summary>
  ''' Opens a worksheet to add or update an alert.
  ''' </summary>
  ''' <param name="pAlert">The alert which shall be shown in the worksheet.</param>
  Friend Sub New(ByVal pAlert As Persistency.Entities.Alert)
    ' Passes the alert symbol and the given alert to the base sheet before initializing; a Nothing
    ' alert means a new one is being added.
    MyBase.New(Symbol.Alert, pAlert)
    Me.Initialize()
  End Sub

  ''' <summary>
  ''' Opens a workspace to add a new alert.
  ''' </summary>
  Friend Sub New()
    Me.New(Nothing)
  End Sub

#Region "General Page"

  Private ReadOnly Property GeneralPage_NameField As New TextField("[@Core.Ui.AlertSheet.GeneralPage.NameField.Title@]")
  Private ReadOnly Property GeneralPage_UserField As New UserContainerField("[@Core.Ui.AlertSheet.GeneralPage.UserField.Title@]")
  Private ReadOnly Property GeneralPage_DatasourceField As New DropDownField("[@Core.Ui.AlertSheet.GeneralPage.DatasourceField.Title@]")
  Private ReadOnly Property GeneralPage_CycleOverFieldField As New CheckboxField("[@Core.Ui.AlertSheet.GeneralPage.CycleOverFieldField.Title@]")
  Private ReadOnly Property GeneralPage_CycleFieldNameField As New DropDownField("[@Core.Ui.AlertSheet.GeneralPage.CycleFieldNameField.Title@]")
  Private ReadOnly Property GeneralPage_ConditionCodeField As New TextField("[@Core.Ui.AlertSheet.GeneralPage.ConditionCodeField.Title@]")

#End Region

#Region "Filters Page"

  Protected ReadOnly Property FiltersPage_FiltersEditor As New FiltersEditor()

#End Region

#Region "Execution Plan Page"

  Private ReadOnly Property ExecutionPlanPage_ExecutionPlanEditor As New ExecutionPlanEditor()
  Private ReadOnly Property ExecutionPlanPage_SilencePeriodField As New TimeSpanField("[@Core.Ui.AlertSheet.ExecutionPlanPage.SilencePeriodField.Title@]")

#End Region

#Region "Entity Sheet Implementation"

  Protected Overrides Sub InitializeUi()
    MyBase.InitializeUi()

#Region "General Page"

    ' Each page holds a single Group, and the With block works on that group's component
    ' collection, so every field below lands in it in the order added.
    With Me.Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.AlertSheet.GeneralPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components
      .Add(Me.GeneralPage_NameField)

      With Me.GeneralPage_UserField
        .AllowUser = True
        .AllowUserGroup = False
        ' Only management-service administrators see the user field; for everyone else
        ' LoadEntityIntoUserInterface fills it with the current user.
        .Visible = Me.MaySetUser()
      End With

      .Add(Me.GeneralPage_UserField)

      .Add(Me.GeneralPage_DatasourceField)
      ' Rebuilds the cycle field list from the selected datasource's cached field names, sorted
      ' ascending, and then selects the previous choice by tag again. For example, with Host
      ' selected and a new datasource offering Zone and Host, the list becomes Host, Zone and Host
      ' is reselected.
      AddHandler Me.GeneralPage_DatasourceField.SelectionChanged,
        Sub()
          ' The previous tag is read before the list is cleared, because clearing removes the
          ' current selection.
          Dim lPreviousFieldSelection As Object = Me.GeneralPage_CycleFieldNameField.GetSelectedTag(Of Object)(Nothing)

          With Me.GeneralPage_CycleFieldNameField
            With .Items
              .Clear()

              If Me.GeneralPage_DatasourceField.GetSelectedTag(Of Persistency.Entities.Datasource)(Nothing) IsNot Nothing Then
                For Each lFieldName In (From qFieldName In Me.GeneralPage_DatasourceField.GetSelectedTag(Of Persistency.Entities.Datasource)(Nothing).GetOrCreateCache().FieldNames
                                        Select qFieldName
                                        Order By qFieldName Ascending)
                  .Add(New DropDownInput.DropDownItem(lFieldName, lFieldName, lFieldName))
                Next
              End If
            End With

            ' With no datasource selected the list stays empty, and the filters editor keeps
            ' whatever datasource it had before.
            If Me.GeneralPage_DatasourceField.GetSelectedTag(Of Persistency.Entities.Datasource)(Nothing) IsNot Nothing Then
              Me.GeneralPage_CycleFieldNameField.SelectItemByTag(lPreviousFieldSelection)

              Me.FiltersPage_FiltersEditor.Datasource = Me.GeneralPage_DatasourceField.GetSelectedTag(Of Persistency.Entities.Datasource)(Nothing)
            End If
          End With
        End Sub
      .Add(Me.GeneralPage_CycleOverFieldField)

      ' The cycle field name is editable only while cycling over a field is checked; the line
      ' after the handler disables it until the checkbox changes.
      AddHandler Me.GeneralPage_CycleOverFieldField.CheckedChanged,
        Sub()
          Me.GeneralPage_CycleFieldNameField.Enabled = Me.GeneralPage_CycleOverFieldField.Checked
        End Sub
      Me.GeneralPage_CycleFieldNameField.Enabled = False
      .Add(Me.GeneralPage_CycleFieldNameField)

      .Add(Me.GeneralPage_ConditionCodeField)
    End With

#End Region

#Region "Filters Page"

    With Me.Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.AlertSheet.FiltersPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components
      With Me.FiltersPage_FiltersEditor
        .Width = ComponentLength.FromPercentage(100)
        .Height = ComponentLength.FromPercentage(100)
      End With
      .Add(Me.FiltersPage_FiltersEditor)
    End With

#End Region

#Region "Execution Plan Page"

    With Me.Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.AlertSheet.ExecutionPlanPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components
      Me.ExecutionPlanPage_ExecutionPlanEditor.Width = ComponentLength.FromPercentage(100)
      .Add(Me.ExecutionPlanPage_ExecutionPlanEditor)

      .Add(Me.ExecutionPlanPage_SilencePeriodField)
    End With

#End Region

  End Sub

  ''' <summary>
  ''' The alert window has a fixed size of 700 by 490, independent of content.
  ''' </summary>
  Friend Overrides Function GetWindowWidth() As ComponentLength
    Return ComponentLength.FromAbsolute(700)
  End Function

  Friend Overrides Function GetWindowHeight() As ComponentLength
    Return ComponentLength.FromAbsolute(490)
  End Function

  Protected Overrides Sub LoadSupportingData()
    MyBase.LoadSupportingData()

#Region "General Page"

    With Me.GeneralPage_DatasourceField
      With .Items
        .Clear()

        ' The case is chosen by the exact runtime type of the service, so a derived service type
        ' matches neither branch and leaves the drop-down empty.
        Select Case Services.ServiceRequestContext.Service.GetType
          Case GetType(Services.Hub.HubService)
            ' The hub service offers only the datasources the current user is authorized for in
            ' the session's workspace, and only those whose authorization grants the alerting
            ' permission.
            For Each lAuthorization In (From qAuthorization In Services.ServiceRequestContext.User.GetDatasourceAuthorizations(Services.UiServiceRequestContext.Session.CurrentWorkspace)
                                        Select qAuthorization
                                        Order By qAuthorization.Datasource.Name Ascending)
              If lAuthorization.GrantsPermission(Persistency.Entities.DatasourceAuthorization.DatasourcePermission.UseAlerting) Then
                .Add(New DropDownInput.DropDownItem(lAuthorization.Datasource.Id.ToString(), lAuthorization.Datasource.Name, lAuthorization.Datasource))
              End If
            Next

          Case GetType(Services.Management.ManagementService)
            ' The management service offers every datasource of the workspace that supports
            ' expressions, regardless of user authorizations.
            For Each lDatasource In (From qDatasource In Data.WorkspaceContext.GetDatasources()
                                     Where qDatasource.HasFeatures(Persistency.Entities.DatasourceFeature.Expressions)
                                     Select qDatasource
                                     Order By qDatasource.Name Ascending)
              .Add(New DropDownInput.DropDownItem(lDatasource.Id.ToString(), lDatasource.Name, lDatasource))
            Next

        End Select
      End With

      ' Selects the first datasource if the list has one, otherwise none.
      .SelectFirstOrNone()
    End With

#End Region

  End Sub

  Protected Overrides Sub LoadEntityIntoUserInterface()
    Me.GeneralPage_NameField.Text = Me.Entity.Name
    ' An administrator on the management service sees the stored owner; in every other case the
    ' alert is shown as owned by the requesting user, and that user is written back on save.
    If Me.MaySetUser() Then
      Me.GeneralPage_UserField.Value = Me.Entity.User
    Else
      Me.GeneralPage_UserField.Value = Services.ServiceRequestContext.User
    End If
    ' Selection by tag works only if LoadSupportingData has already put the entity's datasource
    ' into the list.
    Me.GeneralPage_DatasourceField.SelectItemByTag(Me.Entity.Datasource)
    Me.GeneralPage_CycleOverFieldField.Checked = Me.Entity.CycleOverField
    ' The stored cycle field name is only reselected when cycling is on; its list comes from the
    ' datasource handler, so the datasource is selected first.
    If Me.Entity.CycleOverField Then
      Me.GeneralPage_CycleFieldNameField.SelectItemByTag(Me.Entity.CycleFieldName)
    End If
    Me.GeneralPage_ConditionCodeField.Text = Me.Entity.ConditionCode

    Me.FiltersPage_FiltersEditor.Filters = Me.Entity.Filters

    Me.ExecutionPlanPage_ExecutionPlanEditor.Entity = Me.Entity.ExecutionPlan
    Me.ExecutionPlanPage_SilencePeriodField.Value = Me.Entity.SilencePeriod
  End Sub

  Protected Overrides Sub WriteEntityFromUserInterface()
    Me.Entity.Name = Me.GeneralPage_NameField.Text
    Me.Entity.User = DirectCast(Me.GeneralPage_UserField.Value, Persistency.Entities.User)
    Me.Entity.Datasource = Me.GeneralPage_DatasourceField.GetSelectedTag(Of Persistency.Entities.Datasource)(Nothing)
    Me.Entity.CycleOverField = Me.GeneralPage_CycleOverFieldField.Checked
    ' When cycling is off, an empty string is stored so that no earlier field name stays on the
    ' alert.
    If Me.Entity.CycleOverField Then
      Me.Entity.CycleFieldName = Me.GeneralPage_CycleFieldNameField.GetSelectedTag(Of String)(Nothing)
    Else
      Me.Entity.CycleFieldName = String.Empty
    End If
    Me.Entity.ConditionCode = Me.GeneralPage_ConditionCodeField.Text

    ' The plan editor builds a new plan entity from its inputs, which replaces the alert's plan.
    Me.Entity.ExecutionPlan = Me.ExecutionPlanPage_ExecutionPlanEditor.GetEntity()
    Me.Entity.SilencePeriod = Me.ExecutionPlanPage_SilencePeriodField.Value
  End Sub

#End Region

  ''' <summary>
  ''' True only when the request runs on the management service and the requesting user is an
  ''' administrator.
  ''' </summary>
  Private Function MaySetUser() As Boolean
    Return TypeOf Services.ServiceRequestContext.Service Is Services.Management.ManagementService AndAlso Services.ServiceRequestContext.User.Type = Security.UserType.Administrator
  End Function

End Class
End Namespace
