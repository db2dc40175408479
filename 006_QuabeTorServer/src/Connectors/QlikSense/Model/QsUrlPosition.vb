' Two positions for a Url, Dimension 0 and Attribute 1, stored in one Byte.
Namespace Connectors.QlikSense.Model
Friend Enum QsUrlPosition As Byte
  Dimension
  Attribute
End Enum
End Namespace
