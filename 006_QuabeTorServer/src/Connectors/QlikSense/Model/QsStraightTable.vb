' Wraps a straight-table visualization, deriving its totals label and position from the layout.
' Pagination is exposed as a layout flag that is written back through a soft patch. A theme read
' from the layout's "components" array is cached until Invalidate clears it.
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
  Friend Class QsStraightTable : Inherits QsVisualization
    
    Friend Overrides ReadOnly Property TotalsLabel() As System.String
      Get
        Return Me.Layout.GetString("totals/label", "Totals")
      End Get
    End Property
    
    Friend Overrides ReadOnly Property TotalsPosition() As QsTotalsPosition
      Get
        ' With no measures the result is None whatever the layout says. Next, a "totals/show" of
        ' "auto" or "true", compared case-insensitively, yields Top before "totals/position" is
        ' consulted. Only otherwise does the position string choose Top, Bottom or None.
        If (Me.HyperCube.OrderedMeasures.Count = 0) Then
          Return QsTotalsPosition.None
        ElseIf (Me.Layout.GetString("totals/show", "").ToLower() = "auto" OrElse Me.Layout.GetString("totals/show", "").ToLower() = "true") Then
          Return QsTotalsPosition.Top
        End If
        
        Select Case Me.Layout.GetString("totals/position", "").ToLower()
          Case "top"
            Return QsTotalsPosition.Top
            
          Case "bottom"
            Return QsTotalsPosition.Bottom
            
          Case Else
            Return QsTotalsPosition.None
            
        End Select
      End Get
    End Property
    
    Friend Property UsePagination() As System.Boolean
      Get
        Return Me.Layout.GetBoolean("usePagination", False)
      End Get
      Set
        ' Writes the flag as a replace patch on "/usePagination" with the lowercase text "true" or
        ' "false". The getter reads the layout and defaults to False.
        Me.ApplySoftPatches(QsNxPatch.FromReplace("/usePagination", value.ToString().ToLower()))
      End Set
    End Property
    
    Private m_Theme As QsStraightTableTheme = Nothing
    
    Friend Property Theme() As QsStraightTableTheme
      Get
        If (Me.m_Theme Is Nothing) Then
          For Each lComponent As JsonNode In Me.Layout.GetArray("components", New JsonArray())
            If (lComponent.GetString("key", "") = "theme") Then
              
              Me.m_Theme = QsStraightTableTheme.FromJsonObject(lComponent)
              
              Exit For
              
            End If
          Next
          
          If (Me.m_Theme Is Nothing) Then
            Me.m_Theme = QsStraightTableTheme.FromEmpty()
          End If
        End If
        
        Return Me.m_Theme
      End Get
      Private Set(value As QsStraightTableTheme)
        Me.m_Theme = value
      End Set
    End Property
    
    Friend Sub New(pApp As QsApp, pHandle As System.Int32, pInstantiationRequest As JsonRpcRequest, pInstantiationResponse As JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub
    
    ''' <summary>
    ''' Clears the cached theme so the next read rebuilds it from the current layout.
    ''' </summary>
    Friend Overrides Sub Invalidate()
      MyBase.Invalidate
      Me.Theme = Nothing
    End Sub
    
  End Class
End Namespace
