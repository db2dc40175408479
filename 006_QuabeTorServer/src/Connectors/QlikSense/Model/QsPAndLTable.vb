' Exposes the formatting settings of a pivot-style P&L visualization by reading keys from the
' Layout JSON inherited from QsVisualization. It turns numeric codes into font sizes and
' alignments and color strings into Drawing.Color values. Nothing is cached: every getter reads
' Layout again, and an unsupported code throws at the moment it is read. Conditional coloring is
' parsed into the separate, immutable QsPAndLTableColorByPerformanceSettings, which only
' FromJsonObject creates, fed with the object under the layout's conditionalcoloring key.
Imports System.Drawing
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
  Friend Class QsPAndLTable
    Inherits QsVisualization

#Region "Constants"
    ''' <summary>
    ''' Shared, so one value serves all instances, and it is exposed only through the read-only
    ''' TypeSpecifier property.
    ''' </summary>
    Private Shared _TypeSpecifier As String = "qlik-smart-pivot"
    Friend Shared ReadOnly Property TypeSpecifier As String
      Get
        Return _TypeSpecifier
      End Get
    End Property
#End Region

#Region "Properties"
    Friend ReadOnly Property FontFamily As String
      Get
        ' A missing key yields an empty string rather than Nothing.
        Return Layout.GetString("FontFamily", "")
      End Get
    End Property
    Friend ReadOnly Property HeaderFontSize As Integer
      Get
        ' Codes map to points: 1 gives 11 and 2 gives 12. A missing key reads as 0 and falls into
        ' Case Else, so the getter throws rather than returning a default.
        Select Case Layout.GetInt32("lettersizeheader", 0)
          Case 1 : Return 11
          Case 2 : Return 12
          Case Else : Throw New Exception("The header font size '" & Layout.GetInt32("lettersizeheader", 0).ToString & "' is not supported.")
        End Select
      End Get
    End Property
    Friend ReadOnly Property HeaderTextAlignment As QsTextAlignment
      Get
        ' Only codes 1 to 3 are accepted; a missing key reads as 0 and, like any other number,
        ' throws.
        Select Case Layout.GetInt32("HeaderAlign", 0)
          Case 1 : Return QsTextAlignment.Left
          Case 2 : Return QsTextAlignment.Centered
          Case 3 : Return QsTextAlignment.Right
          Case Else : Throw New Exception("The header text alignment '" & Layout.GetInt32("HeaderAlign", 0).ToString & "' is not supported.")
        End Select
      End Get
    End Property
    Friend ReadOnly Property HeaderTextColor As Drawing.Color
      Get
        ' The color string sits one level down, under the color key of the schema object, hence
        ' the slash path; the conversion itself is left to QsAppConnector.ConvertToColor.
        Return QsAppConnector.ConvertToColor(Layout.GetString("HeaderTextColorSchema/color", ""))
      End Get
    End Property
    Friend ReadOnly Property HeaderBackgroundColor As Drawing.Color
      Get
        Return QsAppConnector.ConvertToColor(Layout.GetString("HeaderColorSchema/color", ""))
      End Get
    End Property
    Friend ReadOnly Property BodyFontSize As Integer
      Get
        ' Uses the same codes as HeaderFontSize but one point smaller: 1 gives 10 and 2 gives 11.
        ' A table with both codes at 1 therefore has 11-point headers over 10-point cells.
        Select Case Layout.GetInt32("lettersize", 0)
          Case 1 : Return 10
          Case 2 : Return 11
          Case Else : Throw New Exception("The cell font size '" & Layout.GetInt32("lettersize", 0).ToString & "' is not supported.")
        End Select
      End Get
    End Property
    Friend ReadOnly Property BodyTextColor As Drawing.Color
      Get
        ' Unlike the other colors, this one is read as a plain string and resolved through
        ' Color.FromName, so it is matched against the .NET color names instead of going through
        ' ConvertToColor.
        Return Drawing.Color.FromName(Layout.GetString("BodyTextColorSchema", ""))
      End Get
    End Property
    Friend ReadOnly Property CellTextAlignment As QsTextAlignment
      Get
        ' ToLower makes the match case-insensitive, so Center and CENTER both map to Centered;
        ' this key holds alignment words, not the numeric codes HeaderAlign uses.
        Select Case Layout.GetString("cellTextAlignment", "").ToLower
          Case "left" : Return QsTextAlignment.Left
          Case "center" : Return QsTextAlignment.Centered
          Case "right" : Return QsTextAlignment.Right
          Case Else : Throw New Exception("The cell text alignment '" & Layout.GetString("cellTextAlignment", "") & "' is not supported.")
        End Select
      End Get
    End Property
    Friend ReadOnly Property OddRowBackgroundColor As Drawing.Color
      Get
        ' Odd and even row colors are read from separate keys, using the same slash path form as
        ' the header colors.
        Return QsAppConnector.ConvertToColor(Layout.GetString("rowOddBGColor/color", ""))
      End Get
    End Property
    Friend ReadOnly Property EvenRowBackgroundColor As Drawing.Color
      Get
        Return QsAppConnector.ConvertToColor(Layout.GetString("rowEvenBGColor/color", ""))
      End Get
    End Property
    Friend ReadOnly Property ColumnWidth As Integer
      Get
        ' Returned as the raw slider value with no scaling; 0 when the key is missing.
        Return Layout.GetInt32("columnwidthslider", 0)
      End Get
    End Property
    Friend ReadOnly Property StylingFieldName As String
      Get
        Return Layout.GetString("stylingfield", "")
      End Get
    End Property
    Friend ReadOnly Property ColorByPerformance As Boolean
      Get
        ' Only the enabled flag is read here; the rest of the same conditionalcoloring object is
        ' parsed by ColorByPerformanceSettings.
        Return Layout.GetBoolean("conditionalcoloring/enabled", False)
      End Get
    End Property
    Friend ReadOnly Property ColorByPerformanceSettings As QsPAndLTableColorByPerformanceSettings
      Get
        ' Builds a new settings object on each access, so callers that read several of its values
        ' should keep one instance.
        Return QsPAndLTableColorByPerformanceSettings.FromJsonObject(Layout.GetObject("conditionalcoloring", Nothing))
      End Get
    End Property
    Friend ReadOnly Property Indent As Boolean
      Get
        Return Layout.GetBoolean("indentbool", False)
      End Get
    End Property
#End Region

#Region "Construction"
    ''' <summary>
    ''' Construction only passes the app, handle and instantiation exchange to the base class; all
    ''' layout reading happens later, in the getters.
    ''' </summary>
    Friend Sub New(ByVal pApp As QsApp, ByVal pHandle As Integer, ByVal pInstantiationRequest As JsonRpcRequest, ByVal pInstantiationResponse As JsonRpcResponse)
      MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
    End Sub
#End Region

  End Class

  ''' <summary>
  ''' Holds the conditional coloring rules: which dimension rows and which measures are colored, two
  ''' limit values, and text and background colors for the poor, fair and good levels. All fields
  ''' are set once by the private constructor and exposed read-only.
  ''' </summary>
  Friend Class QsPAndLTableColorByPerformanceSettings

#Region "Properties"
    Private _ColorAllDimensions As Boolean = False
    Friend ReadOnly Property ColorAllDimensions As Boolean
      Get
        Return _ColorAllDimensions
      End Get
    End Property
    ''' <summary>
    ''' Row names follow the order of the rows array, and an entry is an empty string when its row
    ''' has no rowname.
    ''' </summary>
    Private _ColorDimensionValues As String() = Nothing
    Friend ReadOnly Property ColorDimensionValues As String()
      Get
        Return _ColorDimensionValues
      End Get
    End Property
    Private _ColorAllMeasures As Boolean = False
    Friend ReadOnly Property ColorAllMeasures As Boolean
      Get
        Return _ColorAllMeasures
      End Get
    End Property
    ''' <summary>
    ''' Parsed from a comma-separated string; the array is empty when that string is blank.
    ''' </summary>
    Private _ColorMeasureIndices As Integer() = Nothing
    Friend ReadOnly Property ColorMeasureIndices As Integer()
      Get
        Return _ColorMeasureIndices
      End Get
    End Property
    ''' <summary>
    ''' There are only two limits; the good colors have no limit value of their own.
    ''' </summary>
    Private _PoorLimitValue As Double = Double.MinValue
    Friend ReadOnly Property PoorLimitValue As Double
      Get
        Return _PoorLimitValue
      End Get
    End Property
    Private _PoorTextColor As Drawing.Color = Color.Empty
    Friend ReadOnly Property PoorTextColor As Drawing.Color
      Get
        Return _PoorTextColor
      End Get
    End Property
    Private _PoorBackgroundColor As Drawing.Color = Color.Empty
    Friend ReadOnly Property PoorBackgroundColor As Drawing.Color
      Get
        Return _PoorBackgroundColor
      End Get
    End Property
    Private _FairLimitValue As Double = Double.MinValue
    Friend ReadOnly Property FairLimitValue As Double
      Get
        Return _FairLimitValue
      End Get
    End Property
    Private _FairTextColor As Drawing.Color = Color.Empty
    Friend ReadOnly Property FairTextColor As Drawing.Color
      Get
        Return _FairTextColor
      End Get
    End Property
    Private _FairBackgroundColor As Drawing.Color = Color.Empty
    Friend ReadOnly Property FairBackgroundColor As Drawing.Color
      Get
        Return _FairBackgroundColor
      End Get
    End Property
    Private _GoodTextColor As Drawing.Color = Color.Empty
    Friend ReadOnly Property GoodTextColor As Drawing.Color
      Get
        Return _GoodTextColor
      End Get
    End Property
    Private _GoodBackgroundColor As Drawing.Color = Color.Empty
    Friend ReadOnly Property GoodBackgroundColor As Drawing.Color
      Get
        Return _GoodBackgroundColor
      End Get
    End Property
#End Region

#Region "Construction"
    ''' <summary>
    ''' Private, so FromJsonObject is the only way to create an instance.
    ''' </summary>
    Private Sub New(ByVal pColorAllDimensions As Boolean, ByVal pColorDimensionValues As String(), ByVal pColorAllMeasures As Boolean, pColorMeasureIndices As Integer(), ByVal pPoorLimitValue As Double, ByVal pPoorTextColor As Drawing.Color, ByVal pPoorBackgroundColor As Drawing.Color, ByVal pFairLimitValue As Double, ByVal pFairTextColor As Drawing.Color, ByVal pFairBackgroundColor As Drawing.Color, ByVal pGoodTextColor As Drawing.Color, ByVal pGoodBackgroundColor As Drawing.Color)
      _ColorAllDimensions = pColorAllDimensions
      _ColorDimensionValues = pColorDimensionValues
      _ColorAllMeasures = pColorAllMeasures
      _ColorMeasureIndices = pColorMeasureIndices
      _PoorLimitValue = pPoorLimitValue
      _PoorTextColor = pPoorTextColor
      _PoorBackgroundColor = pPoorBackgroundColor
      _FairLimitValue = pFairLimitValue
      _FairTextColor = pFairTextColor
      _FairBackgroundColor = pFairBackgroundColor
      _GoodTextColor = pGoodTextColor
      _GoodBackgroundColor = pGoodBackgroundColor
    End Sub
#End Region

#Region "Methods"
    Friend Shared Function FromJsonObject(ByVal pObject As JsonObject) As QsPAndLTableColorByPerformanceSettings
      Dim lDimensionValues As New List(Of String)
      ' A missing rows key gives an empty array and so an empty value list. A row without rowname
      ' still adds an entry, which keeps positions aligned with the rows array.
      For Each lItem In pObject.GetArray("rows", New JsonArray())
        lDimensionValues.Add(lItem.GetString("rowname", ""))
      Next
      Dim lMeasureIndices As New List(Of Integer)
      ' The Length of the trimmed string is converted to Boolean, so blank or whitespace-only text
      ' skips parsing and leaves the index list empty.
      If pObject.GetString("measures", "").Trim.Length Then
        For Each lIndex As String In pObject.GetString("measures", "").Split(",")
          ' Example: "0,2" gives indices 0 and 2. Convert.ToInt32 accepts spaces around a number,
          ' as in "0, 2", but an empty piece such as the middle of "0,,2", or any non-number,
          ' throws FormatException.
          lMeasureIndices.Add(Convert.ToInt32(lIndex))
        Next
      End If
      ' Missing thresholds default to 0 and missing flags to False. Each of the six colors is
      ' converted through ConvertToColor from its own slash path.
      Return New QsPAndLTableColorByPerformanceSettings(pObject.GetBoolean("colorall", False), lDimensionValues.ToArray(), pObject.GetBoolean("colorallmeasures", False), lMeasureIndices.ToArray(), pObject.GetDouble("threshold_poor", 0), QsAppConnector.ConvertToColor(pObject.GetString("textcolor_poor/color", "")), QsAppConnector.ConvertToColor(pObject.GetString("color_poor/color", "")), pObject.GetDouble("threshold_fair", 0), QsAppConnector.ConvertToColor(pObject.GetString("textcolor_fair/color", "")), QsAppConnector.ConvertToColor(pObject.GetString("color_fair/color", "")), QsAppConnector.ConvertToColor(pObject.GetString("textcolor_good/color", "")), QsAppConnector.ConvertToColor(pObject.GetString("color_good/color", "")))
    End Function
#End Region

  End Class
End Namespace
