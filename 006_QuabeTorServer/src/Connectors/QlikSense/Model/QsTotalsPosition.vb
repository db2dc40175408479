' Totals placement in one Byte; None is 0, so an unset field reads as None.
Namespace Connectors.QlikSense.Model
Friend Enum QsTotalsPosition As Byte
  None
  Top
  Bottom
End Enum
End Namespace
