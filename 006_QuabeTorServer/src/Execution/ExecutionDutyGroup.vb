Namespace Execution

  ''' <summary>
  ''' Duties that the engine assigns together under one key: a group stays assigned while any
  ''' executor of its key runs.
  ''' </summary>
  Friend Class ExecutionDutyGroup

    Friend ReadOnly Property Key As String
    Friend ReadOnly Property Duties As ExecutionDuty()

    Friend Sub New(pKey As String, ParamArray pDuties() As ExecutionDuty)
      Me.Key = pKey
      Me.Duties = pDuties
    End Sub

    ''' <summary>
    ''' The group continues as its first duty does; an empty group executes.
    ''' </summary>
    Friend ReadOnly Property ContinuationType As ExecutionDuty.ExecutionDutyContinuationType
      Get
        If Me.Duties.Length = 0 Then Return ExecutionDuty.ExecutionDutyContinuationType.Execute
        Return Me.Duties(0).ContinuationType
      End Get
    End Property

    ''' <summary>
    ''' The number of executors the group takes from the licensed parallel executions: duties that
    ''' use an additional executor do not count.
    ''' </summary>
    Friend ReadOnly Property RequiredLicenseRelevantExecutors As Int16
      Get
        Return CShort(Me.Duties.Count(Function(pDuty) Not pDuty.UsesAdditionalExecutor))
      End Get
    End Property

  End Class

End Namespace
