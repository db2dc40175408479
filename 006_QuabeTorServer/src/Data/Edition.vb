' Two editions held in one Byte; OnPremise is 0 and so the default value.
Namespace Data
Public Enum Edition As Byte
  OnPremise
  Saas
End Enum
End Namespace
