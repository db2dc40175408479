''' <summary>
''' Credentials as plain data: a type that picks custom or Windows credentials, plus a username and
''' a password that both start empty.
''' </summary>
Public Class CredentialsStructure
  Inherits EntityStructure

  ''' <summary>
  ''' Byte-backed, with Custom as 0 and the default.
  ''' </summary>
  Public Enum CredentialsType As Byte
    Custom = 0
    Windows = 1
  End Enum

  <InteropStructureProperty(False)>
  Public Property Type As CredentialsType = CredentialsType.Custom

  <InteropStructureProperty(False)>
  Public Property Username As String = String.Empty

  <InteropStructureProperty(False)>
  Public Property Password As String = String.Empty

End Class
