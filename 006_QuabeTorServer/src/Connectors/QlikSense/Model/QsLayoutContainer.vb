' Reads a layout container's layout to produce its placed child objects with their positions and
' sizes, plus the plain list of child identifiers. GetObjects joins two arrays: qChildList/qItems,
' indexed by childRefId, and objects, whose entries carry bounds and a condition. Results are
' returned read-only.
Imports System.Collections.ObjectModel
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
  Friend Class QsLayoutContainer
    Inherits QsVisualization
    Implements IQsGenericObjectContainer

#Region "Constructors"

    Friend Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As JsonRpcRequest, pInstantiationResponse As JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub

#End Region

#Region "Instance Methods"

    Friend Function GetObjects() As IEnumerable(Of QsLayoutContainerObject)

      Dim tIdentifiers As New Dictionary(Of String, QsGenericObjectIdentifier)
      Dim tObjects As New List(Of QsLayoutContainerObject)

      Dim tItem As JsonNode
      For Each tItem In Me.Layout.GetArray("qChildList/qItems", New JsonArray)
        ' Indexing by childRefId lets each placed object find its identifier; a repeated
        ' childRefId keeps the last item, because the indexer overwrites.
        tIdentifiers(tItem.GetString("qData/childRefId")) = QsGenericObjectIdentifier.FromJsonObject(DirectCast(tItem, JsonObject))
      Next tItem

      For Each tObject As JsonNode In Me.Layout.GetArray("objects", New JsonArray)
        ' Only objects whose condition is missing (read as -1) or negative are kept, so a
        ' condition of 0 or 1 drops the object. Each kept object's childRefId must appear in the
        ' child list, or the dictionary lookup throws.
        If tObject.GetInt32("condition", -1) < 0 Then
          ' Missing bounds default to 0, so an object without bounds gets position (0, 0) and zero
          ' size.
          tObjects.Add(New QsLayoutContainerObject(tIdentifiers(tObject.GetString("childRefId")).Id,
                                                   tIdentifiers(tObject.GetString("childRefId")).Type,
                                                   tObject.GetDecimal("bounds/x", 0D),
                                                   tObject.GetDecimal("bounds/y", 0D),
                                                   tObject.GetDecimal("bounds/width", 0D),
                                                   tObject.GetDecimal("bounds/height", 0D)))
        End If
      Next tObject

      Return New ReadOnlyCollection(Of QsLayoutContainerObject)(tObjects)

    End Function

    ''' <summary>
    ''' Lists every child-list item in list order, whatever its condition, just as QsContainer does.
    ''' </summary>
    Friend Function GetGenericObjectIdentifiers() As IEnumerable(Of QsGenericObjectIdentifier) Implements IQsGenericObjectContainer.GetGenericObjectIdentifiers

      Dim tIdentifiers As New List(Of QsGenericObjectIdentifier)
      For Each tItem As JsonNode In Me.Layout.GetArray("qChildList/qItems", New JsonArray)
        tIdentifiers.Add(QsGenericObjectIdentifier.FromJsonObject(DirectCast(tItem, JsonObject)))
      Next tItem

      Return New ReadOnlyCollection(Of QsGenericObjectIdentifier)(tIdentifiers)

    End Function

#End Region

  End Class
End Namespace
