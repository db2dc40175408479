Namespace Network
''' <summary>
''' None is 0, so an unset protocol means no encryption. Tls10 to Tls12 follow as 1 to 3.
''' </summary>
Friend Enum NetworkSecurityProtocol As Byte

#Region "Values"

  ''' <summary>
  ''' No encryption.
  ''' </summary>
  ''' <remarks></remarks>
  None

  ''' <summary>
  ''' TLS v1.0 Network Security Protocol.
  ''' </summary>
  ''' <remarks></remarks>
  Tls10

  ''' <summary>
  ''' TLS v1.1 Network Security Protocol.
  ''' </summary>
  ''' <remarks></remarks>
  Tls11

  ''' <summary>
  ''' TLS v1.2 Network Security Protocol.
  ''' </summary>
  ''' <remarks></remarks>
  Tls12

#End Region

End Enum
End Namespace
