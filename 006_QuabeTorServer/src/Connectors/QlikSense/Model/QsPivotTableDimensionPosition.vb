' Where a pivot table dimension sits, held in one Byte: Top is 0, Left 1.
Namespace Connectors.QlikSense.Model
Friend Enum QsPivotTableDimensionPosition As Byte
  Top
  Left
End Enum
End Namespace
