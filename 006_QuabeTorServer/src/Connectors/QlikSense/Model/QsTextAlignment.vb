' Text alignment choices held in one Byte; Auto is 0, so it is the default value.
Namespace Connectors.QlikSense.Model
Friend Enum QsTextAlignment As Byte
  Auto
  Left
  Centered
  Right
End Enum
End Namespace
