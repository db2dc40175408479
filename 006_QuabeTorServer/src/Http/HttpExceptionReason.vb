Namespace Http
''' <summary>
''' SessionExpired is 0, so a reason left unset reads as SessionExpired rather than NotAuthorized.
''' </summary>
Friend Enum HttpExceptionReason As Byte

#Region "Values"

  ''' <summary>
  ''' When a request is made with expired session and service instance is restarted.
  ''' </summary>
  ''' <remarks></remarks>
  SessionExpired

  ''' <summary>
  ''' When a request to a protected resource or action is made, but the current user is not logged in,
  ''' or the user's type is not authorized to the request - such as a standard user makes a request to an administrator action.
  ''' </summary>
  ''' <remarks></remarks>
  NotAuthorized

#End Region

End Enum
End Namespace
