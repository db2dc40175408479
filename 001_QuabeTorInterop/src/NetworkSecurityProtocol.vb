''' <summary>
''' Byte-backed transport security choice: no security protocol, or TLS version 1.0, 1.1 or 1.2.
''' </summary>
Public Enum NetworkSecurityProtocol As Byte
    None
    Tls10
    Tls11
    Tls12
End Enum
