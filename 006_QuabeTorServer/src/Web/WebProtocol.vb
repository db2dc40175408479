Namespace Web
''' <summary>
''' Each secure member directly follows its plain one: Http 0 and Https 1, Ftp 2 and SFtp 3, Ws 4
''' and Wss 5.
''' </summary>
Friend Enum WebProtocol As Byte

#Region "Values"

  ''' <summary>
  ''' Sets Unsecure Web Request.
  ''' </summary>
  ''' <remarks></remarks>
  Http

  ''' <summary>
  ''' Sets Secure Web Request.
  ''' </summary>
  ''' <remarks></remarks>
  Https

  ''' <summary>
  ''' Sets File Transfer Protocol Request.
  ''' </summary>
  ''' <remarks></remarks>
  Ftp

  ''' <summary>
  ''' Sets Secure Shell File Transfer Protocol Request.
  ''' </summary>
  ''' <remarks></remarks>
  SFtp

  Ws

  Wss

#End Region

End Enum
End Namespace
