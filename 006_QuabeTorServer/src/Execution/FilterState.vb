Imports QuabeTor.Server.Collections

Namespace Execution
  Friend Class FilterState
    ''' <summary>
    ''' Keys use the default comparer, so field names are matched case-sensitively.
    ''' </summary>
    Friend ReadOnly Property ValuesByFieldName As Dictionary(Of String, ObjectList) = New Dictionary(Of String, ObjectList)
  End Class

  ''' <summary>
  ''' Meant for a Using block. Filter states are saved on construction and restored on Dispose.
  ''' </summary>
  Friend Class FilterStateContext
    Implements IDisposable

    Private ReadOnly Property Context As TaskExecutionContext = Nothing
    Private ReadOnly Property RequiresNoAction As Boolean = False

    Friend Sub New(ByVal pContext As TaskExecutionContext)
      Me.New(pContext, False)
    End Sub

    ''' <summary>
    ''' With pRequiresNoAction True, neither save nor restore runs, so callers can keep the same
    ''' Using block either way.
    ''' </summary>
    Friend Sub New(ByVal pContext As TaskExecutionContext, ByVal pRequiresNoAction As Boolean)
      Context = pContext
      RequiresNoAction = pRequiresNoAction

      If RequiresNoAction = False Then Context.SaveFilterStates()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If RequiresNoAction = False Then Context.RestoreFilterStates()
    End Sub
  End Class
End Namespace
