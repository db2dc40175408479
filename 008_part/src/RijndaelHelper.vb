''' <summary>
''' Decrypts licence keys. The product's key for them is its secret and is not part of this build,
''' so every key is refused.
''' </summary>
Class RijndaelHelper
    Friend Shared Function DecryptFromBase64String(text As String) As String
        Throw New Security.Cryptography.CryptographicException("The licence key cannot be read: the product's key is not part of this build.")
    End Function
End Class
