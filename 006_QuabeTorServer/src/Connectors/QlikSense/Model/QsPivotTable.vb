' Wraps a pivot-table visualization and exposes its theme. The theme is read lazily from the first
' layout "components" entry whose "key" is "theme" and cached until Invalidate clears it. When no
' such entry exists, an empty theme is cached instead, so callers never receive Nothing.
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
  Friend Class QsPivotTable : Inherits QsVisualization
    
    Private m_Theme As QsPivotTableTheme = Nothing
    
    Friend Property Theme() As QsPivotTableTheme
      Get
        If (Me.m_Theme Is Nothing) Then
          For Each lComponent As JsonNode In Me.Layout.GetArray("components", New JsonArray())
            If (lComponent.GetString("key", "") = "theme") Then
              
              Me.m_Theme = QsPivotTableTheme.FromJsonObject(lComponent)
              
              Exit For
              
            End If
          Next
          
          If (Me.m_Theme Is Nothing) Then
            Me.m_Theme = QsPivotTableTheme.FromEmpty()
          End If
        End If
        
        Return Me.m_Theme
      End Get
      Private Set
        Me.m_Theme = value
      End Set
    End Property
    
    Friend Sub New(pApp As QsApp, pHandle As System.Int32, pInstantiationRequest As JsonRpcRequest, pInstantiationResponse As JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub
    
    ''' <summary>
    ''' Clears the cached theme after the base invalidation, so the next Theme read scans the layout
    ''' again instead of returning the old value.
    ''' </summary>
    Friend Overrides Sub Invalidate()
      MyBase.Invalidate
      Me.Theme = Nothing
    End Sub
    
  End Class
End Namespace
