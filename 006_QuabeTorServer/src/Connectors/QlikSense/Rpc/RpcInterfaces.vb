Namespace Connectors.QlikSense.Rpc

  ''' <summary>
  ''' Is told of what happens on an RPC connection: handles that became invalid, and a reset.
  ''' </summary>
  Friend Interface IRpcConnectionCallbackRecipient
    Sub NotifyInvalidatedHandles(pHandles As IEnumerable(Of Integer))
    Function NotifyRpcConnectionReset() As RpcConnectionResetResult
  End Interface

  ''' <summary>
  ''' Opens an RPC connection and is told of the authentication cookie it receives.
  ''' </summary>
  Friend Interface IRpcConnectionInitiator
    Sub NotifyAuthenticationCookie(pCookie As RpcCookie)
  End Interface

  ''' <summary>
  ''' How an RPC connection authenticates: not at all, with its headers, or with NTLM.
  ''' </summary>
  Friend Enum RpcAuthenticationMethod As Byte
    None
    Header
    Ntlm
  End Enum

End Namespace
