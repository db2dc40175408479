' Edits an execute-task action in a sheet with one general page holding a task drop-down, a
' wait-for-completion checkbox and a parameter-values editor. LoadSupportingData fills the
' drop-down with the workspace's tasks. LoadEntityIntoUserInterface copies the entity's task, flag
' and parameter values into the fields. WriteEntityFromUserInterface copies the selected task and
' flag back. A SelectionChanged handler on the drop-down ties the two fields together, so changing
' the chosen task changes which parameters the editor offers.
Namespace Services.Management.Ui

Friend Class ExecuteTaskActionSheet
    Inherits ActionSheet(Of Persistency.Entities.ExecuteTaskAction)

    Private ReadOnly Property GeneralPage_TaskField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.ExecuteTaskActionSheet.GeneralPage.TaskField.Title@]")
    Private ReadOnly Property GeneralPage_WaitForExecutionToBeFinishedField As New QuabeTor.Server.Ui.CheckboxField("[@ManagementService.Ui.ExecuteTaskActionSheet.GeneralPage.WaitForExecutionToBeFinishedField.Title@]")
    Private ReadOnly Property GeneralPage_ParameterValuesEditor As New ParameterValuesEditor()

    Friend Sub New(pExecuteTaskAction As Persistency.Entities.ExecuteTaskAction)
        MyBase.New(QuabeTor.Server.Ui.Symbol.Start, pExecuteTaskAction)

        Initialize()
    End Sub

    Friend Sub New()
        Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
        MyBase.InitializeUi()

        ' Builds the general page with a single group and keeps that group's component list, so
        ' the fields below appear in the order they are added.
        Dim mGeneralPageGroupComponents = Me.Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.ExecuteTaskActionSheet.GeneralPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group()).CastAs(Of QuabeTor.Server.Ui.Group)().Components
        mGeneralPageGroupComponents.Add(Me.GeneralPage_TaskField)
        ' Keeps the editor's offered parameters in step with the drop-down. With no task selected
        ' the editor gets an empty array rather than Nothing. Otherwise it gets the Parameters of
        ' the task stored as the selected item's tag.
        AddHandler Me.GeneralPage_TaskField.SelectionChanged, Sub()
                                                                  If Me.GeneralPage_TaskField.GetSelectedTag(Of Persistency.Entities.Task)(Nothing) Is Nothing Then
                                                                      Me.GeneralPage_ParameterValuesEditor.AvailableParameters = New Persistency.Entities.Parameter() {}
                                                                  Else
                                                                      Me.GeneralPage_ParameterValuesEditor.AvailableParameters = Me.GeneralPage_TaskField.GetSelectedTag(Of Persistency.Entities.Task)(Nothing).Parameters
                                                                  End If
                                                              End Sub
        mGeneralPageGroupComponents.Add(Me.GeneralPage_WaitForExecutionToBeFinishedField)
        ' The editor takes the full width and height of the group, filling the space left below
        ' the two fields.
        With Me.GeneralPage_ParameterValuesEditor
            .Width = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
            .Height = QuabeTor.Server.Ui.ComponentLength.FromPercentage(100)
        End With
        mGeneralPageGroupComponents.Add(Me.GeneralPage_ParameterValuesEditor)

        InitializeAppearancePage()
    End Sub

    ''' <summary>
    ''' Fixed window of 600 by 500, taller than the authorization sheet to make room for the
    ''' parameter editor.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
        Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
        Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(500)
    End Function

    Protected Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData()

        Dim mTaskFieldItems = Me.GeneralPage_TaskField.Items
        ' Clearing first means a repeated load replaces the list instead of appending duplicate
        ' tasks.
        mTaskFieldItems.Clear()
        ' Each item uses the task Id as its key, the Name as its label and the task itself as its
        ' tag. LoadEntityIntoUserInterface and WriteEntityFromUserInterface later match the
        ' selection by that tag. Tasks are listed alphabetically by name.
        For Each mTask In Data.WorkspaceContext.GetTasks().OrderBy(Function(qTask) qTask.Name)
            mTaskFieldItems.Add(New QuabeTor.Server.Ui.DropDownInput.DropDownItem(mTask.Id.ToString(), mTask.Name, mTask))
        Next

        ' Gives the drop-down a starting selection: the first task, or none when the workspace has
        ' no tasks.
        Me.GeneralPage_TaskField.SelectFirstOrNone()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
        MyBase.LoadEntityIntoUserInterface()

        ' The task is selected before the parameter values are assigned. If the selection raises
        ' SelectionChanged, the editor's available parameters are set before the values arrive.
        Me.GeneralPage_TaskField.SelectItemByTag(Me.Entity.Task)
        Me.GeneralPage_WaitForExecutionToBeFinishedField.Checked = Me.Entity.WaitForExecutionToBeFinished
        Me.GeneralPage_ParameterValuesEditor.ParameterValues = Me.Entity.ParameterValues
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
        MyBase.WriteEntityFromUserInterface()

        ' Stores Nothing when no item is selected.
        Me.Entity.Task = Me.GeneralPage_TaskField.GetSelectedTag(Of Persistency.Entities.Task)(Nothing)
        Me.Entity.WaitForExecutionToBeFinished = Me.GeneralPage_WaitForExecutionToBeFinishedField.Checked
    End Sub

End Class

End Namespace
