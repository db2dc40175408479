' Exposes the display options of a transposed table, for the table as a whole and for each of its
' measures, read from JSON on every property access. QsTransposedTable reads table-wide settings
' from its Layout, and QsTransposedTableMeasure reads per-row settings from the measure's own
' JsonObject. Colour strings go through QsAppConnector.ConvertToColor, and absent keys fall back
' to empty strings, "0" or False.
Imports System.Drawing

Namespace Connectors.QlikSense.Model

  Friend Class QsTransposedTable

    Inherits QsVisualization

#Region "Properties"

    Friend ReadOnly Property FirstColumnHeader As String
      Get
        Return Layout.GetString("labelColHead", "")
      End Get
    End Property

    Friend ReadOnly Property HeaderTextColor As System.Drawing.Color
      Get
        Return QsAppConnector.ConvertToColor(Layout.GetString("headTextColor", ""))
      End Get
    End Property

    Friend ReadOnly Property HeaderBackgroundColor As System.Drawing.Color
      Get
        Return QsAppConnector.ConvertToColor(Layout.GetString("headBackColor", ""))
      End Get
    End Property

    Friend ReadOnly Property ShowTableBorders As Boolean
      Get
        ' Unlike FormatAllValues and HideDecimals, this flag is read as a JSON boolean with False
        ' as the default rather than compared to the string "1".
        Return Layout.GetBoolean("qBorderOn", False)
      End Get
    End Property

    Friend ReadOnly Property PositiveValueColor As Color
      Get
        Return QsAppConnector.ConvertToColor(Layout.GetString("posTextColor", ""))
      End Get
    End Property

    Friend ReadOnly Property NegativeValueColor As Color
      Get
        Return QsAppConnector.ConvertToColor(Layout.GetString("negTextColor", ""))
      End Get
    End Property

    Friend ReadOnly Property FormatAllValues As Boolean
      Get
        ' Only the exact string "1" counts as true. "true", "0" or a missing value all give False.
        Return Layout.GetString("formatAll", "") = "1"
      End Get
    End Property

    Friend ReadOnly Property HideDecimals As Boolean
      Get
        ' Same rule as FormatAllValues: only "1" is true.
        Return Layout.GetString("hideDecimals", "") = "1"
      End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' All four arguments go straight to the base class; the class holds no fields of its own, so
    ''' every property reflects the Layout at the moment it is read.
    ''' </summary>
    Friend Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As Json.Rpc.JsonRpcRequest, pInstantiationResponse As Json.Rpc.JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Measure view exposing the transposed table's per-row options stored under myOptions.
  ''' </summary>
  Friend Class QsTransposedTableMeasure

    Inherits QsMeasure

#Region "Properties"

    Friend ReadOnly Property ShowBold As Boolean
      Get
        Return JsonObject.GetBoolean("myOptions/showBold", False)
      End Get
    End Property

    Friend ReadOnly Property ShowItalic As Boolean
      Get
        Return JsonObject.GetBoolean("myOptions/showItalic", False)
      End Get
    End Property

    Friend ReadOnly Property BackgroundColor As Color
      Get
        Return QsAppConnector.ConvertToColor(JsonObject.GetString("myOptions/backColor", ""))
      End Get
    End Property

    Friend ReadOnly Property IndentLevel As Integer
      Get
        ' indentLevel is stored as a string in the JSON and converted to Int32 here.
        Return Convert.ToInt32(JsonObject.GetString("myOptions/indentLevel", "0"))
      End Get
    End Property

    Friend ReadOnly Property UsesAutoFormat As Boolean
      Get
        ' This key sits at the measure's root, not under myOptions like the other per-row options.
        Return JsonObject.GetBoolean("qIsAutoFormat", False)
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(pJsonObject As Json.JsonObject, pDefinitionIndex As Integer, pOrderedIndex As Integer)
      MyBase.New(pJsonObject, pDefinitionIndex, pOrderedIndex)
    End Sub

    ''' <summary>
    ''' Reuses the source measure's JsonObject reference and both indices rather than reading new
    ''' JSON.
    ''' </summary>
    Friend Shared Function FromMeasure(pMeasure As QsMeasure) As QsTransposedTableMeasure
      ' Only measures already built as QsMeasure can be viewed this way; the new object starts
      ' from the same JSON and positions.
      Return New QsTransposedTableMeasure(pMeasure.JsonObject, pMeasure.DefinitionIndex, pMeasure.OrderedIndex)
    End Function

#End Region

  End Class

End Namespace
