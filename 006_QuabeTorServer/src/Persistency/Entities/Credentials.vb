Imports System.Security
Imports QuabeTor.Server.Cryptography
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Platform.Windows
Imports QuabeTor.Server.Xml

Namespace Persistency.Entities
    ''' <summary>
    ''' Represents a set of credentials that lacks any kind of attribution and that is meant to be associated with any number of components.
    ''' </summary>
    Friend Class Credentials
        Inherits ComponentEntity

#Region "Types"

        ''' <summary>
        ''' Represents the set of credentials types.
        ''' </summary>
        Friend Enum CredentialsType As Byte
            ''' <summary>
            ''' Represents a username/password pair.
            ''' </summary>
            Custom

            ''' <summary>
            ''' Represents a Windows user account.
            ''' </summary>
            Windows
        End Enum

#End Region

#Region "Constants"

        ''' <summary>
        ''' Windows-type keys carry this marker, encrypted, instead of a password. FromAccessKey
        ''' accepts a Windows key only if its Secret decrypts to this exact text, so changing it
        ''' invalidates every Windows key already issued.
        ''' </summary>
        Private Const WindowsAccountAccessKeySecret As String = "<windows-account-access-key-secret>"

#End Region

#Region "Instance construction"

        ''' <summary>
        ''' Creates a new transient instance.
        ''' </summary>
        Public Sub New()
            Me.Type = CredentialsType.Custom
            Me.Username = String.Empty
            ' A new instance never has a Nothing password. It holds the encryption of an empty
            ' text.
            Me.Password = EncryptedString.FromPlainText(String.Empty)
        End Sub

#End Region

#Region "Instance properties"

        ''' <summary>
        ''' Gets or sets the type.
        ''' </summary>
        <EntityProperty()>
        Friend Property Type As CredentialsType

        ''' <summary>
        ''' Gets or sets the username.
        ''' </summary>
        <EntityProperty()>
        Friend Property Username As String

        ''' <summary>
        ''' Gets or sets the password.
        ''' </summary>
        <EntityProperty(EntityPropertyFeature.InternalSecret)>
        Friend Property Password As EncryptedString

#End Region

#Region "Instance methods"

        ''' <summary>
        ''' Determines whether the credentials represents the current Windows user account.
        ''' </summary>
        ''' <returns>Returns true if the credentials represent the current Windows user account; false, otherwise.</returns>
        Friend Function RepresentCurrentWindowsIdentity() As Boolean
            Return Me.RepresentWindowsIdentity(WindowsSupporter.GetCurrentWindowsIdentity())
        End Function

        ''' <summary>
        ''' Determines whether the credentials represents the given Windows identity.
        ''' </summary>
        ''' <param name="pIdentity">The Windows identity to be compared against the credentials.</param>
        ''' <returns>Returns true if the credentials equal the given Windows identity; false, otherwise.</returns>
        Friend Function RepresentWindowsIdentity(pIdentity As Principal.WindowsIdentity) As Boolean
            ' Custom credentials never represent a Windows identity, even if the usernames match.
            If Me.Type <> CredentialsType.Windows Then
                Return False
            End If

            If Me.Username.ToLower() <> pIdentity.Name.ToLower() Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Gets an access key that can be used to identify this credentials set.
        ''' </summary>
        ''' <returns>Returns a <see cref="String"/> containing the credentials's access key.</returns>
        Friend Function GetAccessKey() As String
            Dim vRootXmlDocument As XmlDocument = Nothing

            vRootXmlDocument = New XmlDocument()

            vRootXmlDocument.RootElement = New XmlElement("AccessType")
            ' The type is stored as its byte value, Custom "0" and Windows "1". Reordering or
            ' renumbering the enum would change how existing keys are read.
            vRootXmlDocument.RootElement.SetAttribute("Type", Convert.ToByte(Me.Type).ToString())
            vRootXmlDocument.RootElement.SetAttribute("Username", Me.Username)

            Select Case Me.Type
                Case CredentialsType.Custom
                    ' The password is already encrypted text. FromAccessKey restores it with
                    ' FromEncryptedText and never sees the plain password.
                    vRootXmlDocument.RootElement.SetAttribute("Secret", Me.Password.EncryptedText)
                Case CredentialsType.Windows
                    vRootXmlDocument.RootElement.SetAttribute("Secret", CryptographySupporter.EncryptText(WindowsAccountAccessKeySecret))
                Case Else
            End Select

            ' The whole XML is encrypted again, so the key is a single opaque string. Only
            ' FromAccessKey can turn it back into credentials.
            Return CryptographySupporter.EncryptText(vRootXmlDocument.GetXmlCode)
        End Function

        ''' <summary>
        ''' Creates an access key based on the specified parameters.
        ''' </summary>
        ''' <param name="pType">A <see cref="CredentialsType"/> value representing the access key's type.</param>
        ''' <param name="pUsername">A <see cref="String"/> containing the access key's username.</param>
        ''' <param name="pPassword">A <see cref="String"/> containing the access key's password.</param>
        ''' <returns>Returns a <see cref="String"/> containing the credentials' access key.</returns>
        Friend Shared Function CreateAccessKey(pType As CredentialsType, pUsername As String, pPassword As String)
            ' The plain password is encrypted at once. The instance is built only to produce the
            ' key and is never stored.
            Return New Credentials() With {.Type = pType, .Username = pUsername, .Password = EncryptedString.FromPlainText(pPassword)}.GetAccessKey()
        End Function

        ''' <summary>
        ''' Creates a transient instance from a given access key.
        ''' </summary>
        ''' <param name="pKey">The access key from which a <see cref="Credentials"/> is to be created.</param>
        ''' <returns>Returns a <see cref="Credentials"/> object.</returns>
        Friend Shared Function FromAccessKey(pKey As String) As Credentials
            Dim vUsername As String = String.Empty
            Dim vRootXmlDocument As XmlDocument = Nothing
            Dim vCredentials As Credentials = Nothing

            vRootXmlDocument = XmlDocument.FromString(CryptographySupporter.DecryptText(pKey))

            vCredentials = New Credentials()
            ' Convert.ToByte throws for a missing, non-numeric or above-255 Type. Any other byte
            ' value ends in Case Else.
            vCredentials.Type = CType(Convert.ToByte(vRootXmlDocument.RootElement.GetAttribute("Type")), CredentialsType)

            Select Case vCredentials.Type
                Case CredentialsType.Custom
                    vCredentials.Username = vRootXmlDocument.RootElement.GetAttribute("Username")
                    ' A Custom key gets no further check. The password stays encrypted in the new
                    ' instance.
                    vCredentials.Password = EncryptedString.FromEncryptedText(vRootXmlDocument.RootElement.GetAttribute("Secret"))

                    Return vCredentials
                Case CredentialsType.Windows
                    vCredentials.Username = vRootXmlDocument.RootElement.GetAttribute("Username")

                    ' The username of a Windows key is taken as given. Only the marker proves the
                    ' key came from GetAccessKey.
                    If CryptographySupporter.DecryptText(vRootXmlDocument.RootElement.GetAttribute("Secret")) <> WindowsAccountAccessKeySecret Then
                        Throw New Exception("The given access key is not valid.")
                    End If

                    Return vCredentials
                Case Else
                    Throw New Exception("The given access key is not valid.")
            End Select
        End Function

#End Region

    End Class
End Namespace
