' Builds the definition of an object that lists the app's master objects, and turns the layout
' returned for it into identifier pairs. BuildDefinition requests items of type "masterobject" and
' maps five of their properties into qData. The layout constructor reads back only each item's
' qInfo/qId and qData/visualization, so renaming the "visualization" key here must be matched
' there.
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
  Friend Class QsMasterObjectList
    Inherits QsGenericObject(Of QsMasterObjectListLayout)

#Region "Construction"
    Protected Sub New(ByVal pApp As QsApp, ByVal pHandle As Integer, ByVal pInstantiationRequest As JsonRpcRequest, ByVal pInstantiationResponse As JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub

    Friend Shared Function BuildDefinition() As JsonObject
      BuildDefinition = New JsonObject()

      Dim lProperties As New JsonObject()
      lProperties("qInfo") = New JsonObject()

      ' A fresh GUID on each call gives every built definition its own id.
      lProperties("qInfo")("qId") = System.Guid.NewGuid.ToString
      lProperties("qInfo")("qType") = "MasterObjectList"

      lProperties("qAppObjectListDef") = New JsonObject()
      lProperties("qAppObjectListDef")("qType") = "masterobject"
      lProperties("qAppObjectListDef")("qData") = New JsonObject()
      lProperties("qAppObjectListDef")("qData")("id") = "/qInfo/qId"
      lProperties("qAppObjectListDef")("qData")("name") = "/qMetaDef/title"
      lProperties("qAppObjectListDef")("qData")("labelExpression") = "/labelExpression"
      lProperties("qAppObjectListDef")("qData")("visualization") = "/visualization"
      lProperties("qAppObjectListDef")("qData")("tags") = "/qMetaDef/tags"

      ' Returns the properties object itself, with qInfo and qAppObjectListDef at its top level.
      Return lProperties
    End Function
#End Region

  End Class

  Friend Class QsMasterObjectListLayout
    Inherits QsGenericObjectLayout

#Region "Properties"
    Private _ObjectIdentifiers As QsGenericObjectIdentifier()
    Friend ReadOnly Property ObjectIdentifiers As QsGenericObjectIdentifier()
      Get
        Return _ObjectIdentifiers
      End Get
    End Property
#End Region

#Region "Construction"
    Friend Sub New(pMasterObjectList As QsMasterObjectList, pLayoutJsonObject As JsonObject)
      MyBase.New(pMasterObjectList, pLayoutJsonObject)

      Dim lObjectIdentifiers As New List(Of QsGenericObjectIdentifier)
      With New With {.Items = pLayoutJsonObject.GetArray("qAppObjectList/qItems", Nothing)}
        For Each lItem In .Items
          ' A missing id or visualization becomes an empty string, so every item still yields an
          ' identifier.
          lObjectIdentifiers.Add(New QsGenericObjectIdentifier(lItem.GetString("qInfo/qId", ""), lItem.GetString("qData/visualization", "")))
        Next
      End With
      ' The array keeps the order of qItems, and ObjectIdentifiers hands it out as is.
      _ObjectIdentifiers = lObjectIdentifiers.ToArray()
      lObjectIdentifiers = Nothing
    End Sub
#End Region

  End Class
End Namespace
