' Marks a value provider as a dimension, so a cell can tell dimensions from measures by type; all
' state lives in the base class.
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model
  Friend Class QsDimension
    Inherits QsValueProvider

#Region "Constructors"

    Friend Sub New(pJsonObject As JsonObject, ByVal pDefinitionIndex As Integer, pOrderedIndex As Integer)
      MyBase.New(pJsonObject, pDefinitionIndex, pOrderedIndex)
    End Sub

#End Region

  End Class
End Namespace
