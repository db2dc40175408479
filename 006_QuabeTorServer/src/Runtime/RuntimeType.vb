Namespace Runtime
''' <summary>
''' Service is 0, so a runtime type left unset reads as Service.
''' </summary>
Friend Enum RuntimeType As Byte

#Region "Values"

  ''' <summary>
  ''' The runtime was started as a windows service.
  ''' </summary>
  ''' <remarks></remarks>
  Service

  ''' <summary>
  ''' The runtime was started as an application.
  ''' </summary>
  ''' <remarks></remarks>
  Application

  ''' <summary>
  ''' The runtime was initiated from a hosted application.
  ''' </summary>
  ''' <remarks></remarks>
  HostApplication

#End Region

End Enum
End Namespace
