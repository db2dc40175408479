' Models a sheet as a visualization whose layout supplies its title, grid size and cell
' placements, and whose child objects are listed by asking the engine over JSON-RPC.
' Layout-derived values are read fresh on each property access. Cells builds a new read-only list
' every time rather than caching one.
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
  Friend Class QsSheet : Inherits QsVisualization : Implements IQsGenericObjectContainer
    
    Friend Overrides ReadOnly Property Title() As System.String
      Get
        ' A non-empty "labelExpression" takes precedence; otherwise the title comes from
        ' "qMeta/title", and an empty string is returned when neither is set.
        If (Me.Layout.HasProperty("labelExpression") = True AndAlso Me.Layout.GetString("labelExpression", "") <> System.String.Empty) Then
          Return Me.Layout.GetString("labelExpression", "")
        End If

        Return Me.Layout.GetString("qMeta/title", "")
      End Get
    End Property
    
    Friend ReadOnly Property Cells() As System.Collections.Generic.IEnumerable(Of QsSheetCell)
      Get
        Dim lCells As System.Collections.Generic.List(Of QsSheetCell) = New System.Collections.Generic.List(Of QsSheetCell)()
        
        For Each lCell As JsonNode In Me.Layout.GetArray("cells", Nothing)
          lCells.Add(QsSheetCell.FromJsonObject(lCell))
        Next
        
        Return New System.Collections.ObjectModel.ReadOnlyCollection(Of QsSheetCell)(lCells)
      End Get
    End Property
    
    Friend ReadOnly Property Rows() As System.Int32
      Get
        ' Both grid dimensions default to 0 when the layout lacks them.
        Return Me.Layout.GetInt32("rows", 0)
      End Get
    End Property
    
    Friend ReadOnly Property Columns() As System.Int32
      Get
        Return Me.Layout.GetInt32("columns", 0)
      End Get
    End Property
    
    Protected Sub New(pApp As QsApp, pHandle As System.Int32, pInstantiationRequest As JsonRpcRequest, pInstantiationResponse As JsonRpcResponse, pName As System.String)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub
    
    Protected Sub New(pApp As QsApp, pHandle As System.Int32, pInstantiationRequest As JsonRpcRequest, pInstantiationResponse As JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub
    
    Friend Function GetGenericObjectIdentifiers() As System.Collections.Generic.IEnumerable(Of QsGenericObjectIdentifier) _
      Implements IQsGenericObjectContainer.GetGenericObjectIdentifiers

      Dim lIds As List(Of QsGenericObjectIdentifier) = New List(Of QsGenericObjectIdentifier)()

      ' Sends "GetChildInfos" on this sheet's handle and turns each entry of the result's "qInfos"
      ' array into an identifier built from its "qId" and "qType", with missing fields becoming
      ' empty strings. The list is wrapped read-only so callers cannot change it.
      For Each lInfo As JsonNode In Me.SendRpcRequest(New JsonRpcRequest(Me.Handle, "GetChildInfos")).Result.GetArray("qInfos", Nothing)
        lIds.Add(New QsGenericObjectIdentifier(lInfo.GetString("qId", ""), lInfo.GetString("qType", "")))
      Next

      Return New System.Collections.ObjectModel.ReadOnlyCollection(Of QsGenericObjectIdentifier)(lIds)
    End Function
    
  End Class
End Namespace
