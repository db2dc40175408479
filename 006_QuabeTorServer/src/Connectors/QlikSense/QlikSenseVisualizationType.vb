' Kinds of Qlik Sense visualization, a whole sheet or a single object, stored as a Byte.
Namespace Connectors.QlikSense

  Friend Enum QlikSenseVisualizationType As Byte
    Sheet
    SingleObject
  End Enum

End Namespace
