' Result of a date and time check, Integer-backed: Valid is set to 0, Ambigious follows as 1,
' Invalid as 2.
Namespace Data
Friend Enum DateTimeValidity
  Valid = 0
  Ambigious
  Invalid
End Enum
End Namespace
