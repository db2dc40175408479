Imports QuabeTor.Server.Publishing

Namespace Publishing
''' <summary>
''' Integer-backed. RemoteDeployment is 0, so an unset policy deploys remotely rather than copying
''' internally.
''' </summary>
Friend Enum PublisherPolicy

#Region "Values"

  ''' <summary>
  ''' Deploy remotely.
  ''' </summary>
  ''' <remarks></remarks>
  RemoteDeployment

  ''' <summary>
  ''' Copy internally (uses PublishingTools class).
  ''' </summary>
  ''' <remarks></remarks>
  InternalCopyWithoutOverwrite

  ''' <summary>
  ''' Copy internally (uses PublishingTools class).
  ''' </summary>
  ''' <remarks></remarks>
  InternalCopyWithOverwrite

#End Region

End Enum
End Namespace
