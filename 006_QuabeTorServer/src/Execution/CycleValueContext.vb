Imports QuabeTor.Server.Data

Namespace Execution

  ''' <summary>
  ''' Sets a cycle value in the current task execution and removes it again when disposed.
  ''' </summary>
  Friend Class CycleValueContext
    Inherits Disposable

    Private ReadOnly Property Name As String

    Friend Sub New(pName As String, pValue As Object)
      Me.Name = pName
      TaskExecutionContext.Current.SetCycleValue(pName, pValue)
    End Sub

    Friend Overrides Sub OnDispose()
      TaskExecutionContext.Current.RemoveCycleValue(Me.Name)
    End Sub

  End Class

End Namespace
