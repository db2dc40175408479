' A straight table visualization that reads its totals settings, its theme and its text-wrapping
' flags from the layout. Most properties re-read the layout on each access. Theme is the
' exception: it is parsed once from the "theme" entry of the components array and cached in
' m_Theme. Invalidate clears that cache after the base invalidation, so the next read parses the
' refreshed layout again.
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model

  Friend Class QsTable

    Inherits QsVisualization

#Region "Properties"

    Friend Overrides ReadOnly Property TotalsLabel As String
      Get
        ' When the layout has no totals label, the fixed text "Totals" is used.
        Return Layout.GetString("totals/label", "Totals")
      End Get
    End Property

    Friend Overrides ReadOnly Property TotalsPosition As QsTotalsPosition
      Get
        ' With no measures there is nothing to total, so no totals row is reported whatever the
        ' settings say.
        If HyperCube.OrderedMeasures.Count = 0 Then Return QsTotalsPosition.None
        Dim sTotalsShow As String = Layout.GetString("totals/show", "").ToLower()
        ' A show value of "auto" or "true" always places totals at the top and ignores position.
        ' Any other show value, including a missing one, lets position decide. For example, show
        ' "false" with position "bottom" gives Bottom, while a missing position gives None.
        Select Case sTotalsShow
          Case "auto", "true"
            Return QsTotalsPosition.Top
          Case Else
            Dim sTotalsPosition As String = Layout.GetString("totals/position", "").ToLower()
            Select Case sTotalsPosition
              Case "top"
                Return QsTotalsPosition.Top
              Case "bottom"
                Return QsTotalsPosition.Bottom
              Case Else
                ' Do nothing.
            End Select
        End Select
        Return QsTotalsPosition.None
      End Get
    End Property

    ''' <summary>
    ''' Gets the table theme. When the layout defines no theme, <see cref="QsTableTheme.FromEmpty"/> is used.
    ''' </summary>
    Friend Property Theme As QsTableTheme
      Get
        ' The first read after construction or after Invalidate scans the components; later reads
        ' return the cached theme.
        If m_Theme Is Nothing Then
          For Each sComponentJsonObject As JsonNode In Layout.GetArray("components", New JsonArray())
            Dim sKey As String = sComponentJsonObject.GetString("key", "")
            If sKey = "theme" Then
              ' Only the first component keyed "theme" is used. DirectCast throws
              ' InvalidCastException if that entry is not a JSON object.
              m_Theme = QsTableTheme.FromJsonObject(DirectCast(sComponentJsonObject, JsonObject))
              Exit For
            End If
          Next
          ' Falling back to an empty theme means the getter never returns Nothing, so a Nothing in
          ' m_Theme always signals that the theme must be rebuilt.
          If m_Theme Is Nothing Then
            m_Theme = QsTableTheme.FromEmpty()
          End If
        End If
        Return m_Theme
      End Get
      Private Set
        m_Theme = Value
      End Set
    End Property
    Private m_Theme As QsTableTheme = Nothing

    ''' <summary>
    ''' Header cell text wrapping is enabled or not
    ''' </summary>
    Friend ReadOnly Property WrapTextInHeaderCells As Boolean
      Get
        Return Layout.GetBoolean("multiline/wrapTextInHeaders", False)
      End Get
    End Property

    ''' <summary>
    ''' Body cell text wrapping is enabled or not
    ''' </summary>
    Friend ReadOnly Property WrapTextInBodyCells As Boolean
      Get
        Return Layout.GetBoolean("multiline/wrapTextInCells", False)
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As Json.Rpc.JsonRpcRequest, pInstantiationResponse As Json.Rpc.JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub

#End Region

#Region "Methods"

    Friend Overrides Sub Invalidate()
      MyBase.Invalidate()
      ' This runs after the base invalidation, so the rebuilt theme comes from the refreshed
      ' layout.
      Theme = Nothing
    End Sub

#End Region

  End Class

End Namespace
