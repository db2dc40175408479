Namespace Execution
''' <summary>
''' Success is 0 and the default. Unlike DeploymentResultType there is no warning member, and
''' Skipped and Aborted come before Failed, so Failed is 3 here but 2 there.
''' </summary>
Friend Enum ExecutionResultType As Byte

#Region "Values"

  ''' <summary>
  ''' Process call did not return error or warning result and succeeded.
  ''' </summary>
  ''' <remarks></remarks>
  Success

  ''' <summary>
  ''' Process call was skipped because the needed condition, set by the execution conditioning action, was not fulfilled.
  ''' </summary>
  ''' <remarks></remarks>
  Skipped

  ''' <summary>
  ''' Process call was aborted.
  ''' </summary>
  ''' <remarks></remarks>
  Aborted

  ''' <summary>
  ''' Process call returned error result.
  ''' </summary>
  ''' <remarks></remarks>
  Failed

#End Region

End Enum
End Namespace
