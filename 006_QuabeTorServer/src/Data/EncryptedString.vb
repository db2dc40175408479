' Wraps a string that is held only in encrypted form, and PlainText decrypts it on every access. A
' default instance has no text. Because a Nothing string equals String.Empty in Visual Basic,
' EncryptedText then returns the encryption of an empty string.
Namespace Data

  Friend Structure EncryptedString

    Private Property UnderlyingEncryptedText As String
    Friend ReadOnly Property EncryptedText As String
      Get
        If Me.UnderlyingEncryptedText = String.Empty Then
          Return Cryptography.CryptographySupporter.EncryptText(String.Empty)
        Else
          Return Me.UnderlyingEncryptedText
        End If
      End Get
    End Property
    Friend ReadOnly Property PlainText As String
      Get
        Return Cryptography.CryptographySupporter.DecryptText(Me.EncryptedText)
      End Get
    End Property

    Friend Shared Function FromPlainText(ByVal pPlainText As String) As EncryptedString
      Return New EncryptedString With {.UnderlyingEncryptedText = Cryptography.CryptographySupporter.EncryptText(pPlainText)}
    End Function

    Friend Shared Function FromEncryptedText(ByVal pEncryptedText As String) As EncryptedString
      Return New EncryptedString With {.UnderlyingEncryptedText = pEncryptedText}
    End Function

  End Structure

End Namespace
