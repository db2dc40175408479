' Wraps a measure's JSON object with its definition index and ordered index, all handed unchanged
' to QsValueProvider.
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model
  Friend Class QsMeasure
    Inherits QsValueProvider

#Region "Construction"
    Friend Sub New(ByVal pJsonObject As JsonObject, ByVal pDefinitionIndex As Integer, ByVal pOrderedIndex As Integer)
      MyBase.New(pJsonObject, pDefinitionIndex, pOrderedIndex)
    End Sub
#End Region

  End Class
End Namespace
