' User kinds in one Byte: StandardUser is 0 and so the default, ApiUser 1, Administrator 2.
Namespace Security
Friend Enum UserType As Byte

#Region "Values"

  StandardUser

  ApiUser

  Administrator

#End Region

End Enum
End Namespace
