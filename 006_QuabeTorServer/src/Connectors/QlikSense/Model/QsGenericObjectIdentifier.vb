' Holds a read-only id and type pair for a generic object, built either from given strings or from
' the qInfo/qId and qInfo/qType paths of a JSON object.
Namespace Connectors.QlikSense.Model
Friend Class QsGenericObjectIdentifier

#Region "Instantiation"

  Friend Sub New(ByVal pId As String, ByVal pType As String)
    ' An empty id, or Nothing, which VB compares as equal to an empty string, only pauses an
    ' attached debugger; the id is still stored.
    If pId = String.Empty AndAlso System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
    _Id = pId
    _Type = pType
  End Sub

  Friend Shared Function FromJsonObject(ByVal pObject As Json.JsonObject) As QsGenericObjectIdentifier
    Return New QsGenericObjectIdentifier(pObject.GetString("qInfo/qId"),
                                         pObject.GetString("qInfo/qType"))
  End Function

#End Region

#Region "Id"

  Private _Id As String = String.Empty
  Friend ReadOnly Property Id As String
    Get
      Return _Id
    End Get
  End Property

#End Region

#Region "Type"

  Private _Type As String = String.Empty
  Friend ReadOnly Property Type As String
    Get
      Return _Type
    End Get
  End Property

#End Region

End Class
End Namespace
