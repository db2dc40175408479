' A tab container visualization that reports the child objects it holds, read from its layout.
' GetGenericObjectIdentifiers lists every child in qChildList/qItems, and the interface member
' only forwards to it. GetVisibleGenericObjectIdentifiers first collects the child references in
' the "objects" array whose condition is not "0". It then maps each reference to a child item and
' keeps the order of "objects". Both methods return read-only collections, and they return empty
' ones when the arrays are missing.
Imports System.Collections.ObjectModel
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model

  Friend Class QsTabContainer

    Inherits QsVisualization

    Implements IQsGenericObjectContainer

#Region "Constructors"

    Friend Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As Json.Rpc.JsonRpcRequest, pInstantiationResponse As Json.Rpc.JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub

#End Region

#Region "Functions"

    Friend Function GetGenericObjectIdentifiers() As IEnumerable(Of QsGenericObjectIdentifier)
      Dim sIdentifiers As New List(Of QsGenericObjectIdentifier)
      ' When qChildList/qItems is missing, the empty default array gives an empty collection. A
      ' missing id or visualization type becomes an empty string in the identifier.
      For Each sChildJsonObject As JsonNode In Layout.GetArray("qChildList/qItems", New JsonArray())
        sIdentifiers.Add(New QsGenericObjectIdentifier(sChildJsonObject.GetString("qInfo/qId", ""), sChildJsonObject.GetString("qData/visualization", "")))
      Next
      Return New ReadOnlyCollection(Of QsGenericObjectIdentifier)(sIdentifiers)
    End Function

    Private Function IQsGenericObjectContainer_GetGenericObjectIdentifiers() As IEnumerable(Of QsGenericObjectIdentifier) Implements IQsGenericObjectContainer.GetGenericObjectIdentifiers
      Return GetGenericObjectIdentifiers()
    End Function

    Friend Function GetVisibleGenericObjectIdentifiers() As IEnumerable(Of QsGenericObjectIdentifier)
      Dim sVisibleObjectChildRefIds As New List(Of String)
      For Each sChildJsonObject As JsonNode In Layout.GetArray("objects", New JsonArray())
        Dim sChildRefId As String = sChildJsonObject.GetString("childRefId", "")
        Dim sCondition As String = sChildJsonObject.GetString("condition", "")
        ' Only the literal condition "0" hides a tab. A missing condition reads as "" and counts
        ' as visible, so "1", "" and any expression text are all kept.
        If sCondition <> "0" Then sVisibleObjectChildRefIds.Add(sChildRefId)
      Next
      Dim sIdentifiers As New List(Of QsGenericObjectIdentifier)
      For Each sObjectChildRefId As String In sVisibleObjectChildRefIds
        ' The child list is scanned again for each visible reference. A reference with no matching
        ' child adds nothing, and a reference listed twice in "objects" adds its child twice.
        For Each sChildJsonObject As JsonNode In Layout.GetArray("qChildList/qItems", New JsonArray())
          Dim sExtendsId As String = sChildJsonObject.GetString("qData/qExtendsId", "")
          Dim sChildRefId As String = sChildJsonObject.GetString("qData/childRefId", "")
          ' A child matches on either its qExtendsId or its childRefId. An empty reference matches
          ' the first child that lacks one of those keys, because both default to "".
          If sExtendsId = sObjectChildRefId OrElse sChildRefId = sObjectChildRefId Then
            sIdentifiers.Add(New QsGenericObjectIdentifier(sChildJsonObject.GetString("qInfo/qId", ""), sChildJsonObject.GetString("qData/visualization", "")))
            ' Only the first matching child is taken for each reference.
            Exit For
          End If
        Next
      Next
      Return New ReadOnlyCollection(Of QsGenericObjectIdentifier)(sIdentifiers)
    End Function

#End Region

  End Class

End Namespace
