' Builds a four-page editing sheet for a Task: general data and parameters, the action hierarchy,
' parallelization settings and execution plans. InitializeUi lays out the controls and wires the
' enable/disable handlers. LoadEntityIntoUserInterface copies the task into the controls, and
' WriteEntityFromUserInterface copies the scalar settings back. The task's parameter list feeds
' both the shared ExpressionField context and the parallelization dropdown, and both are rebuilt
' whenever the parameters editor reports a change. Execution plans are added and removed on the
' task's collection as soon as their child window or confirmation dialog returns, rather than when
' the sheet writes back.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class TaskSheet
    Inherits EntitySheet(Of Task)

    '=================================================================================================================
    ' GeneralPage
    '=================================================================================================================
    Protected WithEvents GeneralPage_GeneralDataGroup_NameField As New TextField("[@ManagementService.Ui.TaskSheet.GeneralPage.GeneralDataGroup.NameField.Title@]")
    Protected WithEvents GeneralPage_GeneralDataGroup_DescriptionField As New TextField("[@ManagementService.Ui.TaskSheet.GeneralPage.GeneralDataGroup.DescriptionField.Title@]")
    ''' <summary>
    ''' Gates the timeout field; when unchecked, the task stores TimeSpan.MinValue as its "no
    ''' timeout" value.
    ''' </summary>
    Protected WithEvents GeneralPage_GeneralDataGroup_HasTimeoutField As New CheckboxField("[@ManagementService.Ui.TaskSheet.GeneralPage.GeneralDataGroup.HasTimeoutField.Title@]")
    Protected WithEvents GeneralPage_GeneralDataGroup_TimeoutField As New TimeSpanField("[@ManagementService.Ui.TaskSheet.GeneralPage.GeneralDataGroup.TimeoutField.Title@]")
    ''' <summary>
    ''' Displays Entity.Id read-only; unlike the other captions, this one is a literal rather than a
    ''' localization key.
    ''' </summary>
    Protected WithEvents GeneralPage_GeneralDataGroup_IdField As New TextField("ID")
    ''' <summary>
    ''' Its ContentChanged event rebuilds the expression context and the parallelization dropdown
    ''' from the task's parameters.
    ''' </summary>
    Protected WithEvents GeneralPage_ParametersGroup_ParametersEditor As New ParametersEditor

    '=================================================================================================================
    ' ActionsPage
    '=================================================================================================================
    Protected WithEvents ActionsPage_ActionsEditor As New ActionHierarchyEditor(ActionHierarchyType.FullActionHierarchy)

    '=================================================================================================================
    ' ParallelizationPage
    '=================================================================================================================
    Protected WithEvents ParallelizationPage_EnableParallelizationField As New CheckboxField("[@ManagementService.Ui.TaskSheet.ParallelizationPage.EnableParallelizationField.Title@]")
    ''' <summary>
    ''' Reads task parameters from the shared ExpressionField context that
    ''' RefreshExpressionFieldContext fills.
    ''' </summary>
    Protected WithEvents ParallelizationPage_NumberOfParallelizedJobsField As New ExpressionField("[@ManagementService.Ui.TaskSheet.ParallelizationPage.NumberOfParallelizedJobsField.Title@]", ExpressionField.ExpressionType.NumberOfParallelizedTaskJobs)
    ''' <summary>
    ''' Each item's value is a parameter name and its tag is the Parameter object, so it can be
    ''' selected either by name or by object.
    ''' </summary>
    Protected WithEvents ParallelizationPage_ParallelizationParameterField As New DropDownField("[@ManagementService.Ui.TaskSheet.ParallelizationPage.ParallelizationParameterField.Title@]")

    '=================================================================================================================
    ' ExecutionPlansPage
    '=================================================================================================================
    Private WithEvents ExecutionPlansPage_ExecutionPlansTable As New Table({
      New Table.TableColumn("[@ManagementService.Ui.TaskSheet.ExecutionPlansPage.ExecutionPlansTable.FrequencyColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left),
      New Table.TableColumn("[@ManagementService.Ui.TaskSheet.ExecutionPlansPage.ExecutionPlansTable.NextExecutionColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Right),
      New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
      New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})
    Private WithEvents ExecutionPlansPage_CreateButton As New Button(Symbol.Create, "[@ManagementService.Ui.TaskSheet.ExecutionPlansPage.CreateButton.Caption@]", "[@ManagementService.Ui.TaskSheet.ExecutionPlansPage.CreateButton.Tooltip@]")

    ''' <summary>
    ''' Initialize runs after the base constructor has received the symbol and the task.
    ''' </summary>
    Friend Sub New(pTask As Task)
      MyBase.New(Symbol.Task, pTask)
      Initialize()
    End Sub

    ''' <summary>
    ''' Passes Nothing as the task to the main constructor.
    ''' </summary>
    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      Dim lCurrentPageComponents As ComponentCollection(Of Component)
      Dim lCurrentGroupComponents As ComponentCollection(Of Component)

      ' The base layout runs before any page is added here.
      MyBase.InitializeUi()

      '-----------------------------------------------------------------------------------------------------------------
      ' GeneralPage
      '-----------------------------------------------------------------------------------------------------------------
      lCurrentPageComponents = Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.TaskSheet.GeneralPage.Title@]")).Components

      ' ----- GeneralDataGroup -----
      lCurrentGroupComponents = lCurrentPageComponents.AddItem(New Group("[@ManagementService.Ui.TaskSheet.GeneralPage.GeneralDataGroup.Title@]")).CastAs(Of Group)().Components
      ' The general group holds the name, description, timeout pair and ID.
      lCurrentGroupComponents.Add(GeneralPage_GeneralDataGroup_NameField)

      With GeneralPage_GeneralDataGroup_DescriptionField
        .Multiline = True
        ' A fixed height is needed because the field is multiline.
        .Height = ComponentLength.FromAbsolute(75)
      End With
      lCurrentGroupComponents.Add(GeneralPage_GeneralDataGroup_DescriptionField)

      lCurrentGroupComponents.Add(GeneralPage_GeneralDataGroup_HasTimeoutField)
      ' Keeps the timeout field enabled only while the checkbox is checked.
      AddHandler GeneralPage_GeneralDataGroup_HasTimeoutField.CheckedChanged,
        Sub()
          GeneralPage_GeneralDataGroup_TimeoutField.Enabled = GeneralPage_GeneralDataGroup_HasTimeoutField.Checked
        End Sub
      ' Starts disabled to match the unchecked default, until CheckedChanged re-derives it.
      GeneralPage_GeneralDataGroup_TimeoutField.Enabled = False
      lCurrentGroupComponents.Add(GeneralPage_GeneralDataGroup_TimeoutField)

      ' Read-only because WriteEntityFromUserInterface never writes the ID back.
      GeneralPage_GeneralDataGroup_IdField.IsReadOnly = True
      lCurrentGroupComponents.Add(GeneralPage_GeneralDataGroup_IdField)

      ' ----- ParametersGroup -----
      lCurrentGroupComponents = lCurrentPageComponents.AddItem(New Group("[@ManagementService.Ui.TaskSheet.GeneralPage.ParametersGroup.Title@]")).CastAs(Of Group)().Components
      With GeneralPage_ParametersGroup_ParametersEditor
        .Width = ComponentLength.FromPercentage(100)
        .Height = ComponentLength.FromPercentage(100)
      End With
      lCurrentGroupComponents.Add(GeneralPage_ParametersGroup_ParametersEditor)
      ' Refreshes the context first and then the dropdown, and both read Me.Entity.Parameters. The
      ' order means expression fields see the current parameters before the dropdown reselects.
      AddHandler GeneralPage_ParametersGroup_ParametersEditor.ContentChanged,
        Sub()
          RefreshExpressionFieldContext()
          ReloadParallelizationParameters()
        End Sub

      '-----------------------------------------------------------------------------------------------------------------
      ' ActionsPage
      '-----------------------------------------------------------------------------------------------------------------
      lCurrentGroupComponents = Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.TaskSheet.ActionsPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components
      ' Fills the whole page.
      With ActionsPage_ActionsEditor
        .Width = ComponentLength.FromPercentage(100)
        .Height = ComponentLength.FromPercentage(100)
      End With
      lCurrentGroupComponents.Add(ActionsPage_ActionsEditor)

      '-----------------------------------------------------------------------------------------------------------------
      ' ParallelizationPage
      '-----------------------------------------------------------------------------------------------------------------
      lCurrentGroupComponents = Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.TaskSheet.ParallelizationPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components

      lCurrentGroupComponents.Add(ParallelizationPage_EnableParallelizationField)
      ' Enables the job-count expression and the parameter dropdown together, only while
      ' parallelization is checked.
      AddHandler ParallelizationPage_EnableParallelizationField.CheckedChanged,
        Sub()
          ParallelizationPage_NumberOfParallelizedJobsField.Enabled = ParallelizationPage_EnableParallelizationField.Checked
          ParallelizationPage_ParallelizationParameterField.Enabled = ParallelizationPage_EnableParallelizationField.Checked
        End Sub

      ' Starts disabled for the same reason as the timeout field; the handler above takes over
      ' once the checkbox changes.
      ParallelizationPage_NumberOfParallelizedJobsField.Enabled = False
      lCurrentGroupComponents.Add(ParallelizationPage_NumberOfParallelizedJobsField)

      ParallelizationPage_ParallelizationParameterField.Enabled = False
      lCurrentGroupComponents.Add(ParallelizationPage_ParallelizationParameterField)

      '-----------------------------------------------------------------------------------------------------------------
      ' ExecutionPlansPage
      '-----------------------------------------------------------------------------------------------------------------
      lCurrentGroupComponents = Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.TaskSheet.ExecutionPlansPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components

      lCurrentGroupComponents.Add(ExecutionPlansPage_ExecutionPlansTable)
      ' Edit and Delete button cells both arrive here and are told apart by the sender name set in
      ' ReloadExecutionPlansTable.
      AddHandler ExecutionPlansPage_ExecutionPlansTable.CellButtonClicked, AddressOf ExecutionPlansPage_ExecutionPlansTable_CellButtonClicked

      lCurrentGroupComponents.Add(ExecutionPlansPage_CreateButton)
      ' New plans are added through a child window; see ExecutionPlansPage_CreateButton_Clicked.
      AddHandler ExecutionPlansPage_CreateButton.Clicked, AddressOf ExecutionPlansPage_CreateButton_Clicked
    End Sub

    ''' <summary>
    ''' The window width and the height below are fixed absolute lengths, 900 by 750.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(900)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(750)
    End Function

    ''' <summary>
    ''' Rebuilds the table from scratch with one row per plan in Me.Entity.ExecutionPlans. Each row
    ''' shows the localized frequency type, the next planned execution converted from UTC to the
    ''' user's local time, and Edit and Delete buttons.
    ''' </summary>
    Private Sub ReloadExecutionPlansTable()
      With ExecutionPlansPage_ExecutionPlansTable.Rows
        .Clear()
        For Each lExecutionPlan In Me.Entity.ExecutionPlans
          ' The row tag is the ExecutionPlan itself; the cell-button handler reads it back through
          ' GetRow(pData).Tag. The button names "Edit" and "Delete" must match the Select Case in
          ' that handler.
          .AddItem(New Table.TableRow(lExecutionPlan)).Cells.AddItems(
            {
            New Table.TableTextCell(lExecutionPlan.Frequency.Type.GetEnumValueCaption().GetLocalizedText()),
            New Table.TableTextCell(ServiceRequestContext.User.FormatShortDateTime(ServiceRequestContext.User.ConvertUtcToLclDateTime(lExecutionPlan.GetNextPlannedExecutionDateTimeUtc().PlannedExecutionDateTime), " "), ServiceRequestContext.User.ConvertUtcToLclDateTime(lExecutionPlan.GetNextPlannedExecutionDateTimeUtc().PlannedExecutionDateTime)),
            New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.WorkspaceAuthorizationsSheet.ListPage.WorkspaceAuthorizationsTable.EditButton.Tooltip@]"),
            New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.WorkspaceAuthorizationsSheet.ListPage.WorkspaceAuthorizationsTable.DeleteButton.Tooltip@]")
            })
        Next
      End With
    End Sub

    ''' <summary>
    ''' Repopulates the dropdown from the task's current parameters while trying to keep the current
    ''' choice.
    ''' </summary>
    Private Sub ReloadParallelizationParameters()
      Dim lSelectedParameter As Parameter

      With ParallelizationPage_ParallelizationParameterField
        ' The selection is captured before Clear, because Clear discards the items that carry the
        ' tag.
        lSelectedParameter = .GetSelectedTag(Of Parameter)()

        .Items.Clear()
        ' Items are sorted by Name, so parameters "b" and "a" appear as a, b whatever order the
        ' editor holds them in.
        For Each lParameter In (From qParameter In Me.Entity.Parameters Order By qParameter.Name)
          .Items.Add(New DropDownInput.DropDownItem(lParameter.Name, lParameter.Name, lParameter))
        Next lParameter

        ' Reselects by the Parameter object rather than by name.
        .SelectItemByTag(lSelectedParameter)
      End With
    End Sub

    ''' <summary>
    ''' The context and the dropdown are filled first. The job-count expression is assigned
    ''' afterwards, and SelectItemByValue needs the dropdown to already contain the parameter names.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
      RefreshExpressionFieldContext()
      ReloadParallelizationParameters()

      '-----------------------------------------------------------------------------------------------------------------
      ' GeneralPage
      '-----------------------------------------------------------------------------------------------------------------
      GeneralPage_GeneralDataGroup_NameField.Text = Me.Entity.Name
      GeneralPage_GeneralDataGroup_DescriptionField.Text = Me.Entity.Description

      ' MinValue means "no timeout": the checkbox is cleared and the field shows zero minutes
      ' instead of MinValue.
      If Me.Entity.Timeout = TimeSpan.MinValue Then
        GeneralPage_GeneralDataGroup_HasTimeoutField.Checked = False
        GeneralPage_GeneralDataGroup_TimeoutField.Value = TimeSpan.FromMinutes(0)
      Else
        GeneralPage_GeneralDataGroup_HasTimeoutField.Checked = True
        GeneralPage_GeneralDataGroup_TimeoutField.Value = Me.Entity.Timeout
      End If

      GeneralPage_GeneralDataGroup_IdField.Text = Entity.Id.ToString()
      ' The editor receives the task's own Parameters collection.
      GeneralPage_ParametersGroup_ParametersEditor.Parameters = Me.Entity.Parameters

      '-----------------------------------------------------------------------------------------------------------------
      ' ActionsPage
      '-----------------------------------------------------------------------------------------------------------------
      ActionsPage_ActionsEditor.RootActionList = Me.Entity.Actions

      '-----------------------------------------------------------------------------------------------------------------
      ' ParallelizationPage
      '-----------------------------------------------------------------------------------------------------------------
      ParallelizationPage_EnableParallelizationField.Checked = Me.Entity.EnableParallelization
      ' The expression and the selected parameter are loaded even when parallelization is off;
      ' only the fields' Enabled state reflects the checkbox.
      ParallelizationPage_NumberOfParallelizedJobsField.Expression = Me.Entity.NumberOfParallelizedJobs
      ' Matches against the item value, which is the parameter name, so an empty name stored while
      ' parallelization was off selects nothing.
      ParallelizationPage_ParallelizationParameterField.SelectItemByValue(Me.Entity.ParallelizationParameterName)

      '-----------------------------------------------------------------------------------------------------------------
      ' ExecutionPlansPage
      '-----------------------------------------------------------------------------------------------------------------
      ReloadExecutionPlansTable()
    End Sub

    ''' <summary>
    ''' Copies back only the name, description, timeout and parallelization settings; parameters,
    ''' actions and execution plans are not assigned here.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()
      Me.Entity.Name = GeneralPage_GeneralDataGroup_NameField.Text
      Me.Entity.Description = GeneralPage_GeneralDataGroup_DescriptionField.Text
      ' Mirrors the load: unchecked becomes TimeSpan.MinValue, and otherwise the field value is
      ' stored.
      If GeneralPage_GeneralDataGroup_HasTimeoutField.Checked Then
        Me.Entity.Timeout = GeneralPage_GeneralDataGroup_TimeoutField.Value
      Else
        Me.Entity.Timeout = TimeSpan.MinValue
      End If
      Me.Entity.EnableParallelization = ParallelizationPage_EnableParallelizationField.Checked
      ' When disabled, both settings are cleared: the job count becomes Nothing and the parameter
      ' name becomes empty, whatever the fields still show.
      If Me.Entity.EnableParallelization Then
        Me.Entity.NumberOfParallelizedJobs = ParallelizationPage_NumberOfParallelizedJobsField.Expression
        ' With no dropdown selection, an empty name is stored instead of dereferencing a missing
        ' tag.
        If Me.ParallelizationPage_ParallelizationParameterField.GetSelectedTag(Of Parameter)() IsNot Nothing Then
          Me.Entity.ParallelizationParameterName = ParallelizationPage_ParallelizationParameterField.GetSelectedTag(Of Parameter)().Name
        Else
          Me.Entity.ParallelizationParameterName = String.Empty
        End If
      Else
        Me.Entity.NumberOfParallelizedJobs = Nothing
        Me.Entity.ParallelizationParameterName = String.Empty
      End If
    End Sub

    ''' <summary>
    ''' The base close logic runs first, then the task's parameters are removed from the shared
    ''' expression context.
    ''' </summary>
    Friend Overrides Sub OnWindowClose()
      MyBase.OnWindowClose()

      ClearExpressionFieldContext()
    End Sub

    ''' <summary>
    ''' The context comes from a Shared accessor, so it is cleared before refilling, which keeps
    ''' repeated calls from stacking copies of the parameters.
    ''' </summary>
    Private Sub RefreshExpressionFieldContext()
      Dim lContext As ExpressionField.ExpressionFieldContext = ExpressionField.GetContext()

      lContext.TaskParameters.Clear()
      lContext.TaskParameters.AddRange(Me.Entity.Parameters)
    End Sub

    Private Sub ClearExpressionFieldContext()
      Dim lContext As ExpressionField.ExpressionFieldContext = ExpressionField.GetContext()

      lContext.TaskParameters.Clear()
    End Sub

    '=================================================================================================================
    ' ExecutionPlansPage
    '=================================================================================================================
    Protected Sub ExecutionPlansPage_ExecutionPlansTable_CellButtonClicked(pSender As String, pData As String)
      ' pSender is the button cell name and pData identifies the row; any other sender is ignored.
      Select Case pSender
        Case "Edit"
          ' Opens the plan's entity window, and the table is only rebuilt if that window reports
          ' changed data.
          Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(CType(ExecutionPlansPage_ExecutionPlansTable.GetRow(pData).Tag, Persistency.Entity),
            Sub(pResult As QuabeTor.Server.Ui.Window.WindowResult)
              If pResult.HasDataBeenChanged Then
                ReloadExecutionPlansTable()
              End If
            End Sub))
        Case "Delete"
          ' The dialog carries the plan as its entity. On confirmation it is removed from the
          ' task's collection immediately and the table is rebuilt; cancelling leaves both
          ' untouched.
          Me.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(), CType(ExecutionPlansPage_ExecutionPlansTable.GetRow(pData).Tag, Persistency.Entity), Nothing,
            Sub(pResult As QuabeTor.Server.Ui.NotificationDialog.NotificationDialogResult)
              If Not pResult.HasBeenCancelled Then
                Me.Entity.ExecutionPlans.Remove(CType(pResult.Entity, ExecutionPlan))
                ReloadExecutionPlansTable()
              End If
            End Sub))
      End Select
    End Sub

    Private Sub ExecutionPlansPage_CreateButton_Clicked(pSender As String)
      ' Opens a window for a new ExecutionPlan, and adds the returned entity to the task's plans
      ' only when data has changed.
      Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(ExecutionPlan),
        Sub(pResult As QuabeTor.Server.Ui.Window.WindowResult)
          If pResult.HasDataBeenChanged Then
            Me.Entity.ExecutionPlans.Add(CType(pResult.Entity, ExecutionPlan))
            ReloadExecutionPlansTable()
          End If
        End Sub))
    End Sub

  End Class
End Namespace
