#Region "Imports"

#End Region

''' <summary>
''' Represents an user identity made of an user directory and an user identifier.
''' </summary>
Public Class UserDirectoryAndUserIdUserIdentity

#Region "Constructors"
  ''' <summary>
  ''' Parameterless constructor; the class declares no members of its own.
  ''' </summary>
  Public Sub New()
  End Sub
#End Region

End Class
