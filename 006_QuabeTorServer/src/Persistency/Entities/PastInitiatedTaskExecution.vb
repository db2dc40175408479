' Before persisting, clears the user, report and datasource links and keeps only the task's
' workspace, or none without a task.
Namespace Persistency.Entities
  Friend Class PastInitiatedTaskExecution : Inherits PastTaskExecution
    'constructor
    Public Sub New()
      MyBase.New()
    End Sub
    'methods
    Protected Overrides Sub OnBeforePersist()
      MyBase.OnBeforePersist()
      Me.User = Nothing
      Me.Report = Nothing
      Me.Datasource = Nothing
      Me.Workspace = Nothing
      If Me.Task IsNot Nothing Then
        Me.Workspace = Me.Task.Workspace
      End If
    End Sub
  End Class
End Namespace
