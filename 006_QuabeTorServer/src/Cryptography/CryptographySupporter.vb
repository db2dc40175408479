' Turns UTF-8 text into Base64 ciphertext and back with Rijndael under the shared Key and Vector.
' It also has helpers for SHA-256 hex digests, trusting certificates on the machine, cleaning
' thumbprints and making random alphanumeric strings. Decrypt builds a fresh cipher from Key and
' Vector on each call, so it only recovers data encrypted under those same values.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Namespace Cryptography
	Friend Partial Class CryptographySupporter

#Region "Cryptographic Constants"

		''' <summary>
		''' Rijndael needs a 16, 24 or 32 byte key and, at the default block size, a 16 byte vector,
		''' or setting them throws.
		''' </summary>
		Private Shared ReadOnly Property Key As Byte()
		Private Shared ReadOnly Property Vector As Byte()

#End Region

#Region "Methods"

#Region "Cryptography - EncryptText"
		''' <summary>
		''' Encrypts a text.
		''' </summary>
		Friend Shared Function EncryptText(pText As String) As String
			' The text goes to UTF-8 bytes, then through encryption, then to Base64; DecryptText
			' undoes these steps in reverse order.
			Return Convert.ToBase64String(Encrypt(Encoding.UTF8.GetBytes(pText)))
		End Function
#End Region

#Region "Cryptography - DecryptText"
		''' <summary>
		''' Decrypts an encrypted text.
		''' </summary>
		Private Shared Function Decrypt(pData As Byte()) As Byte()
			Using lCrypto = New RijndaelManaged With {.Key = Key}
				lCrypto.IV = Vector
				Using lDecryptor As ICryptoTransform = lCrypto.CreateDecryptor
					Using lEncryptedMemoryStream = New MemoryStream(pData)
						Using lCryptoStream = New CryptoStream(lEncryptedMemoryStream, lDecryptor, CryptoStreamMode.Read)
							Using lPlainStream = New MemoryStream()
								' Decryption runs as CopyTo reads the CryptoStream, so a wrong key
								' or damaged data usually throws here on the padding check.
								lCryptoStream.CopyTo(lPlainStream)
								Return lPlainStream.ToArray
							End Using
						End Using
					End Using
				End Using
			End Using
		End Function
		''' <summary>
		''' Decrypts an encrypted text.
		''' </summary>
		Friend Shared Function DecryptText(pText As String) As String
			' VB string equality treats Nothing as empty, so Nothing also returns an empty string.
			If (pText = String.Empty) Then
				Return String.Empty
			Else
				Return Encoding.UTF8.GetString(Decrypt(Convert.FromBase64String(pText)))
			End If
		End Function
#End Region

#Region "Cryptography - ComputeSha256Hash"
		''' <summary>
		''' Computes the hash of the given input.
		''' </summary>
		Friend Shared Function ComputeSha256Hash(pInput As String) As String
			Using lSHA256 As SHA256 = System.Security.Cryptography.SHA256.Create
				Dim lHashBytes = lSHA256.ComputeHash(Encoding.UTF8.GetBytes(pInput))
				Dim lBuilder As New StringBuilder()
				For Each lHashByte In lHashBytes
					' Two lowercase hex digits per byte give 64 characters for the 32-byte hash.
					lBuilder.Append(lHashByte.ToString("x2"))
				Next
				Return lBuilder.ToString
			End Using
		End Function
#End Region

#Region "Cryptography - InstallCertificate"
		''' <summary>
		''' Installates a certificate as trusted.
		''' </summary>
		Friend Shared Sub InstallCertificate(pCertificate As X509Certificate2)
			Dim lCertStore As New X509Store(StoreName.AuthRoot, StoreLocation.LocalMachine)
			lCertStore.Open(OpenFlags.ReadWrite)
			' Removing first makes Add replace any copy already trusted; writing to the
			' LocalMachine store normally needs administrator rights.
			lCertStore.Remove(pCertificate)
			lCertStore.Add(pCertificate)
			lCertStore.Close()
		End Sub
#End Region

#Region "Cryptography - GetValidThumbprint"
		''' <summary>
		''' Validates and repairs a certificate thumbprint.
		''' </summary>
		Friend Shared Function GetValidThumbprint(pThumbprint As String) As String
			Dim lResult As String = String.Empty
			For Each lChar In pThumbprint
				Dim lCharCode As Integer = Convert.ToInt32(lChar)
				' Keeps ASCII 0-9, A-F and a-f in their original case and drops everything else,
				' e.g. "ab:12 Cd" becomes "ab12Cd".
				If (((lCharCode >= 48) AndAlso (lCharCode <= 57)) OrElse ((lCharCode >= 65) AndAlso (lCharCode <= 70)) OrElse ((lCharCode >= 97) AndAlso (lCharCode <= 102))) Then
					lResult &= lChar
				End If
			Next
			Return lResult
		End Function
#End Region

#Region "Cryptography - CreateRandomPassword"

		Public Shared Function CreateRandomAlphaNumericString(pLength As Integer) As String
			' Uses the 62 ASCII letters and digits as the character set.
			Return CreateRandomAlphaNumericString(pLength, 1, "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789".ToCharArray)
		End Function

#End Region

#End Region

	End Class
End Namespace
