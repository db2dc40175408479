Imports QuabeTor.Server.Collections

Namespace Execution
  Friend Class DatasourceState
    ''' <summary>
    ''' Keys use the default comparer, so field names are matched case-sensitively.
    ''' </summary>
    Friend ReadOnly Property ValuesByFieldName As Dictionary(Of String, ObjectList) = New Dictionary(Of String, ObjectList)
    Private ReadOnly Property OriginalVariableValuesByName As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Only the first change of a variable is kept, so a restore goes back to its original value.
    ''' </summary>
    Friend Sub RegisterVariableValueChanged(pName As String, pOriginalValue As Object)
      If Not OriginalVariableValuesByName.ContainsKey(pName) Then OriginalVariableValuesByName.Add(pName, pOriginalValue)
    End Sub

    Friend Function GetOriginalVariableValues() As IEnumerable(Of KeyValuePair(Of String, Object))
      Return OriginalVariableValuesByName.ToList
    End Function
  End Class

  ''' <summary>
  ''' Meant for a Using block. Datasource states are saved on construction and restored on Dispose.
  ''' </summary>
  Friend Class DatasourceStateContext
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

      If RequiresNoAction = False Then Context.SaveDatasourceStates()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If RequiresNoAction = False Then Context.RestoreDatasourceStates()
    End Sub
  End Class
End Namespace
