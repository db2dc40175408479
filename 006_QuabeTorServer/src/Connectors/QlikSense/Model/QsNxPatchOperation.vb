' Patch operation kinds held in one Byte: Add is 0, Replace 1, Remove 2.
Namespace Connectors.QlikSense.Model
Friend Enum QsNxPatchOperation As Byte
  Add
  Replace
  Remove
End Enum
End Namespace
