' How a value is represented, in one Byte: Text is 0, Url 1, Image 2.
Namespace Connectors.QlikSense.Model
Friend Enum QsRepresentationType As Byte
  Text
  Url
  Image
End Enum
End Namespace
