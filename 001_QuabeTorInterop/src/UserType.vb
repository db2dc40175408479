''' <summary>
''' Byte-backed user roles: standard user, API user, or administrator.
''' </summary>
Public Enum UserType As Byte
    StandardUser
    ApiUser
    Administrator
End Enum
