Namespace Deployment
''' <summary>
''' Success is 0, so a result that was never assigned reads as Success, not Failed.
''' </summary>
Friend Enum DeploymentResultType As Byte

#Region "Values"

  ''' <summary>
  ''' Deployment was completed.
  ''' </summary>
  ''' <remarks></remarks>
  Success

  ''' <summary>
  ''' Deployment was completed with warnings.
  ''' </summary>
  ''' <remarks></remarks>
  ContainsWarnings

  ''' <summary>
  ''' Deployment failed.
  ''' </summary>
  ''' <remarks></remarks>
  Failed

#End Region

End Enum
End Namespace
