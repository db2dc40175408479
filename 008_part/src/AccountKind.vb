''' <summary>
''' How the administrator signs in to the server. The silent arguments and the account page name
''' the two kinds in their own words; those names stand for the same two values.
''' </summary>
Friend Enum AccountKind
    ''' <summary>The administrator signs in with a Windows account.</summary>
    Windows = 0
    ''' <summary>The administrator signs in with its own user name and password.</summary>
    Custom = 1
    LocalSystem = Windows
    User = Custom
    MAD_Account = Windows
    DB_Account = Custom
End Enum
