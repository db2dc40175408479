' Edits a task authorization, which grants a user container a set of task permissions. The sheet
' works in one of two modes, depending on whether a task is passed at construction. Without one,
' the user picks the task from a name-ordered drop-down of workspace tasks. With one, the
' drop-down is hidden and a read-only text field shows that task's name instead. On save, a fixed
' task takes precedence over the drop-down, and the user container and permissions are copied from
' their fields.
Namespace Services.Management.Ui

Friend Class TaskAuthorizationSheet
    Inherits QuabeTor.Server.Ui.EntitySheet(Of Persistency.Entities.TaskAuthorization)

    Private m_Task As Persistency.Entities.Task = Nothing

    Private ReadOnly Property GeneralPage_TaskField As New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.TaskAuthorizationSheet.GeneralPage.TaskField.Title@]")
    Private ReadOnly Property GeneralPage_TaskNameField As New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.TaskAuthorizationSheet.GeneralPage.TaskNameField.Title@]")
    Private ReadOnly Property GeneralPage_UserContainerField As New QuabeTor.Server.Ui.UserContainerField("[@ManagementService.Ui.TaskAuthorizationSheet.GeneralPage.UserContainerField.Title@]")
    Private ReadOnly Property GeneralPage_PermissionsField As New QuabeTor.Server.Ui.EnumsField(Of Persistency.Entities.TaskAuthorization.TaskPermission)("[@ManagementService.Ui.TaskAuthorizationSheet.GeneralPage.PermissionsField.Title@]")

    ''' <summary>
    ''' Holds the fixed task for the sheet's lifetime. Its backing field is written only in the
    ''' constructor, and Nothing selects drop-down mode.
    ''' </summary>
    Private ReadOnly Property Task As Persistency.Entities.Task = Nothing

    Friend Sub New()
        Me.New(Nothing, Nothing)
    End Sub

    Friend Sub New(pTaskAuthorization As Persistency.Entities.TaskAuthorization)
        Me.New(pTaskAuthorization, Nothing)
    End Sub

    Friend Sub New(pTaskAuthorization As Persistency.Entities.TaskAuthorization, pTask As Persistency.Entities.Task)
        MyBase.New(QuabeTor.Server.Ui.Symbol.Authorization, pTaskAuthorization)

        ' The task is stored before Initialize() runs, so the overrides it reaches see the chosen
        ' mode.
        Me._Task = pTask

        Initialize()
    End Sub

    Friend Sub New(pTask As Persistency.Entities.Task)
        Me.New(Nothing, pTask)
    End Sub

    Protected Overrides Sub InitializeUi()
        MyBase.InitializeUi()

        Dim mGeneralPageGroupComponents = Me.Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.TaskAuthorizationSheet.GeneralPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group()).CastAs(Of QuabeTor.Server.Ui.Group)().Components
        ' Exactly one of the task drop-down and the task-name field stays visible, depending on
        ' whether a fixed task was given.
        With Me.GeneralPage_TaskField
            If Me.Task IsNot Nothing Then .Visible = False
        End With
        mGeneralPageGroupComponents.Add(Me.GeneralPage_TaskField)
        With Me.GeneralPage_TaskNameField
            .IsReadOnly = True
            If Me.Task Is Nothing Then .Visible = False
        End With
        mGeneralPageGroupComponents.Add(Me.GeneralPage_TaskNameField)
        mGeneralPageGroupComponents.Add(Me.GeneralPage_UserContainerField)
        mGeneralPageGroupComponents.Add(Me.GeneralPage_PermissionsField)
    End Sub

    ''' <summary>
    ''' Fixed window of 600 by 320.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
        Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
        Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(320)
    End Function

    Protected Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData()

        Dim mTaskFieldItems = Me.GeneralPage_TaskField.Items
        mTaskFieldItems.Clear()
        ' The drop-down is filled even when hidden. Each item uses the task Id as key, the Name as
        ' label and the task as tag.
        For Each mTask In Data.WorkspaceContext.GetTasks().OrderBy(Function(qTask) qTask.Name)
            mTaskFieldItems.Add(New QuabeTor.Server.Ui.DropDownInput.DropDownItem(mTask.Id.ToString(), mTask.Name, mTask))
        Next

        ' In fixed-task mode the read-only field shows the task's name. Otherwise it stays empty
        ' and hidden.
        If Me.Task IsNot Nothing Then
            Me.GeneralPage_TaskNameField.Text = Me.Task.Name
        End If
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
        ' Matches the entity's task against the drop-down tags, including when the drop-down is
        ' hidden.
        Me.GeneralPage_TaskField.SelectItemByTag(Entity.Task)
        Me.GeneralPage_UserContainerField.Value = Me.Entity.UserContainer
        Me.GeneralPage_PermissionsField.Values = Me.Entity.Permissions
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
        ' A fixed task overrides the drop-down. For example, a sheet built with task A saves A
        ' whatever is selected in the hidden list. Without a fixed task, the selected tag is
        ' saved, or Nothing when nothing is selected.
        Me.Entity.Task = If(Me.Task Is Nothing, Me.GeneralPage_TaskField.GetSelectedTag(Of Persistency.Entities.Task)(Nothing), Me.Task)
        ' The field's Value is cast to a UserContainer before being stored on the entity.
        Me.Entity.UserContainer = CType(Me.GeneralPage_UserContainerField.Value, Persistency.Entities.UserContainer)
        Me.Entity.Permissions = Me.GeneralPage_PermissionsField.Values
    End Sub

End Class

End Namespace
