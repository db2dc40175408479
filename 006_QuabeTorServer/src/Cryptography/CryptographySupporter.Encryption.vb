Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Namespace Cryptography
	Friend Partial Class CryptographySupporter

		''' <summary>
		''' The product's own key and vector are not part of this project. This installation encrypts
		''' with a key and vector derived from a fixed phrase, so repositories written here can be read
		''' by every program of this project, but not by a product installation elsewhere.
		''' </summary>
		Shared Sub New()
			Using lSha256 As SHA256 = SHA256.Create
				Key = lSha256.ComputeHash(Encoding.UTF8.GetBytes("EncryptedString.Key"))
				Vector = lSha256.ComputeHash(Encoding.UTF8.GetBytes("EncryptedString.Vector")).Take(16).ToArray
			End Using
		End Sub

		Private Shared Function Encrypt(pData As Byte()) As Byte()
			Using lCrypto = New RijndaelManaged With {.Key = Key}
				lCrypto.IV = Vector
				Using lEncryptor As ICryptoTransform = lCrypto.CreateEncryptor
					Return lEncryptor.TransformFinalBlock(pData, 0, pData.Length)
				End Using
			End Using
		End Function

		''' <summary>
		''' Random characters from pCharacters, at least pMinimumLength of them.
		''' </summary>
		Friend Shared Function CreateRandomAlphaNumericString(pLength As Integer, pMinimumLength As Integer, pCharacters As Char()) As String
			Dim lResult As New StringBuilder
			Dim lByte(0) As Byte
			Using lRandom As New RNGCryptoServiceProvider
				For lIndex = 1 To Math.Max(pLength, pMinimumLength)
					lRandom.GetBytes(lByte)
					lResult.Append(pCharacters(lByte(0) Mod pCharacters.Length))
				Next
			End Using
			Return lResult.ToString
		End Function

		''' <summary>
		''' Creates a self-signed certificate for this computer's name, installs it and returns its thumbprint.
		''' </summary>
		Friend Shared Function CreateAndInstallSelfSignedCertificate() As String
			Using lRsa As RSA = RSA.Create(2048)
				Dim lRequest As New CertificateRequest("CN=" & Environment.MachineName, lRsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
				Using lCertificate As X509Certificate2 = lRequest.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(10))
					Dim lInstallable As New X509Certificate2(lCertificate.Export(X509ContentType.Pfx), String.Empty, X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.Exportable)
					InstallCertificate(lInstallable)
					Return lInstallable.Thumbprint
				End Using
			End Using
		End Function

	End Class
End Namespace
