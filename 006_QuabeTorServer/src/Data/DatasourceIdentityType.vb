' Two kinds of identity value held in one Byte: subject or account identifier is 0, e-mail address
' 1.
Namespace Data
Public Enum DatasourceIdentityType As Byte
  SubjectOrAccountIdentifier
  EMailAddress
End Enum
End Namespace
