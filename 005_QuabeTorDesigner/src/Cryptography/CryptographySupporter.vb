' Symmetric encryption helpers built on RijndaelManaged, with the shared Key and Vector set on
' every instance, so Decrypt reverses whatever Encrypt produced. Text is converted through UTF-8,
' and the string variants wrap the ciphertext in Base64, so EncryptTextToString and
' DecryptText(String) form a round trip.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Cryptography

    Friend Class CryptographySupporter

        ''' <summary>
        ''' A 32-byte array gives a 256-bit key. The library's default 128-bit block size matches
        ''' the 16-byte Vector below.
        ''' </summary>
        Private Shared ReadOnly Property Key As Byte() = New Byte(31) {}

        Private Shared ReadOnly Property Vector As Byte() = New Byte(15) {}

        Friend Shared Function Encrypt(pData As Byte()) As Byte()

            Using lRijndaelManaged As RijndaelManaged = New RijndaelManaged

                lRijndaelManaged.Key = Key
                lRijndaelManaged.IV = Vector

                Using lEncryptor As ICryptoTransform = lRijndaelManaged.CreateEncryptor

                    Using lMemoryStream As New MemoryStream

                        Using lCryptoStream As New CryptoStream(lMemoryStream, lEncryptor, CryptoStreamMode.Write)

                            lCryptoStream.Write(pData, 0, pData.Length)
                            ' Writes the padded final block before the buffer is read. Without it
                            ' the returned bytes would lack the last block and could not be
                            ' decrypted.
                            lCryptoStream.FlushFinalBlock()

                            Return lMemoryStream.ToArray()

                        End Using

                    End Using

                End Using

            End Using

        End Function

        Friend Shared Function Decrypt(pData As Byte()) As Byte()

            Using lRijndaelManaged As RijndaelManaged = New RijndaelManaged

                lRijndaelManaged.Key = Key
                lRijndaelManaged.IV = Vector

                Using lDecryptor As ICryptoTransform = lRijndaelManaged.CreateDecryptor

                    Using lMemoryStream As New MemoryStream(pData)

                        Using lCryptoStream As New CryptoStream(lMemoryStream, lDecryptor, CryptoStreamMode.Read)

                            Using lDestinationStream As New MemoryStream()

                                ' Reading through the CryptoStream strips the padding. A different
                                ' key or damaged input raises a CryptographicException here.
                                lCryptoStream.CopyTo(lDestinationStream)

                                Return lDestinationStream.ToArray()

                            End Using

                        End Using

                    End Using

                End Using

            End Using

        End Function

        Friend Shared Function EncryptText(pText As String) As Byte()

            Return Encrypt(Encoding.UTF8.GetBytes(pText))

        End Function

        Friend Shared Function EncryptTextToString(pText As String) As String

            Return Convert.ToBase64String(EncryptText(pText))

        End Function

        Friend Shared Function DecryptText(pData As Byte()) As String

            Return Encoding.UTF8.GetString(Decrypt(pData))

        End Function

        Friend Shared Function DecryptText(pText As String) As String

            Return DecryptText(Convert.FromBase64String(pText))

        End Function

    End Class

End Namespace
