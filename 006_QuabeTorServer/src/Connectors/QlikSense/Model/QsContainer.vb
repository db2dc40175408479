' Exposes a container visualization's children as generic-object identifiers, either all of them
' or only those whose condition is not "0". Both methods read the base class's Layout, build a
' list and wrap it read-only so callers cannot change it.
Imports System.Collections.ObjectModel
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
  Friend Class QsContainer
    Inherits QsVisualization
    Implements IQsGenericObjectContainer

#Region "Constructors"

    Friend Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As JsonRpcRequest, pInstantiationResponse As JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub

#End Region

#Region "Instance Methods"

    Friend Function GetGenericObjectIdentifiers() As IEnumerable(Of QsGenericObjectIdentifier) Implements IQsGenericObjectContainer.GetGenericObjectIdentifiers

      Dim tIdentifiers As New List(Of QsGenericObjectIdentifier)
      ' A missing qChildList falls back to the supplied empty array, giving an empty collection;
      ' each item must be a JSON object, or DirectCast throws.
      For Each tItem As JsonNode In Me.Layout.GetArray("qChildList/qItems", New JsonArray)
        tIdentifiers.Add(QsGenericObjectIdentifier.FromJsonObject(DirectCast(tItem, JsonObject)))
      Next tItem

      Return New ReadOnlyCollection(Of QsGenericObjectIdentifier)(tIdentifiers)

    End Function

    ''' <summary>
    ''' Works in two passes. The first collects the refIds of visible children. The second, in that
    ''' order, finds for each refId the first child-list item whose qExtendsId or containerChildId
    ''' matches it.
    ''' </summary>
    Friend Function GetVisibleGenericObjectIdentifiers() As IEnumerable(Of QsGenericObjectIdentifier)

      Dim tVisibleIds As New List(Of String)
      Dim tIdentifiers As New List(Of QsGenericObjectIdentifier)

      For Each tChild As JsonNode In Me.Layout.GetArray("children", New JsonArray)
        ' Only the exact text "0" hides a child; a missing condition or any other text counts as
        ' visible.
        If tChild.GetString("condition") <> "0" Then
          tVisibleIds.Add(tChild.GetString("refId"))
        End If
      Next tChild

      For Each tVisibleId As String In tVisibleIds
        For Each tItem As JsonNode In Me.Layout.GetArray("qChildList/qItems", New JsonArray)
          If tItem.GetString("qData/qExtendsId") = tVisibleId OrElse tItem.GetString("qData/containerChildId") = tVisibleId Then
            tIdentifiers.Add(QsGenericObjectIdentifier.FromJsonObject(DirectCast(tItem, JsonObject)))
            ' Stopping at the first match means each visible id contributes at most one
            ' identifier; an id with no matching item contributes none.
            Exit For
          End If
        Next tItem
      Next tVisibleId

      Return New ReadOnlyCollection(Of QsGenericObjectIdentifier)(tIdentifiers)

    End Function

#End Region

  End Class
End Namespace
