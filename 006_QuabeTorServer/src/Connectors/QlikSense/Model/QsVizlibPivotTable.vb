' Exposes the styling settings of a Vizlib pivot table as typed values, reading top-level keys of
' the layout JSON each time a property is accessed. Colours go through
' QsAppConnector.ConvertToColor, and font sizes are scaled by 0.75 into Int16. Font style strings
' are searched for the words bold, italic and underline. Alignment keywords map to
' QsTextAlignment, and anything else throws. Settings are grouped by part of the table: top
' header, left header, totals, content cells, null values and zero values.
' QsVizlibPivotTableDimension supplies per-dimension colour choices from a dimension's own JSON by
' overriding the members of QsVizlibPivotTableValueProvider.
Imports System.Drawing
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
    Friend Class QsVizlibPivotTable
        Inherits QsVisualization

#Region "Properties"

        ''' <summary>
        ''' Returned as stored, with no 0.75 scaling, unlike the font sizes; a missing key gives 0.
        ''' </summary>
        Friend ReadOnly Property TopHeaderRowHeight As Integer
            Get
                Return Me.Layout.GetInt32("headerRowHeight", 0)
            End Get
        End Property
        Friend ReadOnly Property DefaultTopHeaderCellTextColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("headerCellsFontColor", ""))
            End Get
        End Property
        Friend ReadOnly Property DefaultTopHeaderCellBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("headerCellsBacgroundColor", ""))
            End Get
        End Property
        ''' <summary>
        ''' Colours from the topDimensionNullValue keys, read separately from the default header
        ''' colours above; both default to empty text.
        ''' </summary>
        Friend ReadOnly Property TopHeaderNullValueTextColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("topDimensionNullValueColor", ""))
            End Get
        End Property
        Friend ReadOnly Property TopHeaderNullValueBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("topDimensionNullValueBgColor", ""))
            End Get
        End Property
        Friend ReadOnly Property TopHeaderCellTextAlignment As QsTextAlignment
            Get
                ' Unlike the finance report, the default here is empty text, so a missing
                ' headerHorizontalTextAlignment also reaches the throw. ToLower makes the match
                ' case-insensitive.
                Select Case Me.Layout.GetString("headerHorizontalTextAlignment", "").ToLower
                    Case "left"
                        Return QsTextAlignment.Left
                    Case "center"
                        Return QsTextAlignment.Centered
                    Case "right"
                        Return QsTextAlignment.Right
                    Case Else
                        Throw New Exception("The top header cell text alignment '" & Me.Layout.GetString("headerHorizontalTextAlignment", "") & "' is not supported.")
                End Select
            End Get
        End Property
        Friend ReadOnly Property TopHeaderFontSize As Int16
            Get
                ' CShort converts the Decimal product and rounds halves to even. 13 gives 9.75,
                ' stored as 10; 14 gives 10.5, stored as 10; a missing key gives 0.
                Return CShort(Me.Layout.GetInt32("headerFontSize", 0) * 0.75D)
            End Get
        End Property
        Friend ReadOnly Property TopHeaderFontBold As Boolean
            Get
                ' Substring test on the lower-cased style text, so one value can switch on several
                ' flags. For example, Bold Italic makes both this and TopHeaderFontItalic True,
                ' and an empty value leaves all three False.
                Return Me.Layout.GetString("headerFontStyle", "").ToLower.Contains("bold")
            End Get
        End Property
        Friend ReadOnly Property TopHeaderFontItalic As Boolean
            Get
                Return Me.Layout.GetString("headerFontStyle", "").ToLower.Contains("italic")
            End Get
        End Property
        Friend ReadOnly Property TopHeaderFontUnderlined As Boolean
            Get
                Return Me.Layout.GetString("headerFontStyle", "").ToLower.Contains("underline")
            End Get
        End Property
        ''' <summary>
        ''' Flag, width and colour are independent keys; the width is read as stored whether or not
        ''' the flag is on.
        ''' </summary>
        Friend ReadOnly Property ShowTopHeaderBorders As Boolean
            Get
                Return Me.Layout.GetBoolean("showHeaderCellsBorder", False)
            End Get
        End Property
        Friend ReadOnly Property TopHeaderBorderWidth As Integer
            Get
                Return Me.Layout.GetInt32("headerCellsBorderWidth", 0)
            End Get
        End Property
        Friend ReadOnly Property TopHeaderBorderColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("headerCellsBorderColor", ""))
            End Get
        End Property

        ''' <summary>
        ''' Left header cells use the leftColumn keys throughout, parallel to the header keys of the
        ''' top header.
        ''' </summary>
        Friend ReadOnly Property DefaultLeftHeaderCellTextColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("leftColumnCellsFontColor", ""))
            End Get
        End Property
        Friend ReadOnly Property DefaultLeftHeaderCellBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("leftColumnCellsBacgroundColor", ""))
            End Get
        End Property
        Friend ReadOnly Property LeftHeaderNullValueTextColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("leftDimensionNullValueColor", ""))
            End Get
        End Property
        Friend ReadOnly Property LeftHeaderNullValueBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("leftDimensionNullValueBgColor", ""))
            End Get
        End Property
        Friend ReadOnly Property LeftHeaderCellTextAlignment As QsTextAlignment
            Get
                ' Same mapping and case-insensitive match as the top header. A missing or unknown
                ' leftCellsTextAlignment throws.
                Select Case Me.Layout.GetString("leftCellsTextAlignment", "").ToLower
                    Case "left"
                        Return QsTextAlignment.Left
                    Case "center"
                        Return QsTextAlignment.Centered
                    Case "right"
                        Return QsTextAlignment.Right
                    Case Else
                        Throw New Exception("The left header cell text alignment '" & Me.Layout.GetString("leftCellsTextAlignment", "") & "' is not supported.")
                End Select
            End Get
        End Property
        Friend ReadOnly Property LeftHeaderFontSize As Int16
            Get
                ' Same scaling and rounding as TopHeaderFontSize, applied to leftColumnFontSize.
                Return CShort(Me.Layout.GetInt32("leftColumnFontSize", 0) * 0.75D)
            End Get
        End Property
        Friend ReadOnly Property LeftHeaderFontBold As Boolean
            Get
                ' Same substring test as the top header styles, applied to leftColumnFontStyle.
                Return Me.Layout.GetString("leftColumnFontStyle", "").ToLower.Contains("bold")
            End Get
        End Property
        Friend ReadOnly Property LeftHeaderFontItalic As Boolean
            Get
                Return Me.Layout.GetString("leftColumnFontStyle", "").ToLower.Contains("italic")
            End Get
        End Property
        Friend ReadOnly Property LeftHeaderFontUnderlined As Boolean
            Get
                Return Me.Layout.GetString("leftColumnFontStyle", "").ToLower.Contains("underline")
            End Get
        End Property
        Friend ReadOnly Property ShowLeftHeaderBorders As Boolean
            Get
                Return Me.Layout.GetBoolean("showLeftColumnCellsBorder", False)
            End Get
        End Property
        Friend ReadOnly Property LeftHeaderBorderWidth As Integer
            Get
                Return Me.Layout.GetInt32("leftColumnCellsBorderWidth", 0)
            End Get
        End Property
        Friend ReadOnly Property LeftHeaderBorderColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("leftColumnCellsBorderColor", ""))
            End Get
        End Property

        Friend ReadOnly Property TotalCellFontSize As Int16
            Get
                ' Scaled like the other sizes, so totalFontSize 16 gives 12.
                Return CShort(Me.Layout.GetInt32("totalFontSize", 0) * 0.75D)
            End Get
        End Property
        Friend ReadOnly Property TotalCellFontBold As Boolean
            Get
                Return Me.Layout.GetString("totalFontStyle", "").ToLower.Contains("bold")
            End Get
        End Property
        Friend ReadOnly Property TotalCellFontItalic As Boolean
            Get
                Return Me.Layout.GetString("totalFontStyle", "").ToLower.Contains("italic")
            End Get
        End Property
        Friend ReadOnly Property TotalCellFontUnderlined As Boolean
            Get
                Return Me.Layout.GetString("totalFontStyle", "").ToLower.Contains("underline")
            End Get
        End Property
        ''' <summary>
        ''' A non-empty totalFontColor wins; otherwise the picker's nested color value is used. If
        ''' both are missing, ConvertToColor receives empty text.
        ''' </summary>
        Friend ReadOnly Property TotalCellTextColor As Color
            Get
                If (Me.Layout.GetString("totalFontColor", "") <> String.Empty) Then
                    Return QsAppConnector.ConvertToColor(Me.Layout.GetString("totalFontColor", ""))
                Else
                    Return QsAppConnector.ConvertToColor(Me.Layout.GetString("totalFontColorPicker/color", ""))
                End If
            End Get
        End Property
        Friend ReadOnly Property TotalCellBackgroundColor As Color
            Get
                ' Same order as TotalCellTextColor: the plain totalBgColor string first, then
                ' totalBgColorPicker/color.
                If (Me.Layout.GetString("totalBgColor", "") <> String.Empty) Then
                    Return QsAppConnector.ConvertToColor(Me.Layout.GetString("totalBgColor", ""))
                Else
                    Return QsAppConnector.ConvertToColor(Me.Layout.GetString("totalBgColorPicker/color", ""))
                End If
            End Get
        End Property

        ''' <summary>
        ''' Scaled like the other sizes; BodyRowHeight reads the same cellsFontSize key without
        ''' scaling.
        ''' </summary>
        Friend ReadOnly Property DefaultContentCellFontSize As Int16
            Get
                Return CShort(Me.Layout.GetInt32("cellsFontSize", 0) * 0.75D)
            End Get
        End Property
        Friend ReadOnly Property DefaultContentCellFontBold As Boolean
            Get
                Return Me.Layout.GetString("cellsFontStyle", "").ToLower.Contains("bold")
            End Get
        End Property
        Friend ReadOnly Property DefaultContentCellFontItalic As Boolean
            Get
                Return Me.Layout.GetString("cellsFontStyle", "").ToLower.Contains("italic")
            End Get
        End Property
        Friend ReadOnly Property DefaultContentCellFontUnderlined As Boolean
            Get
                Return Me.Layout.GetString("cellsFontStyle", "").ToLower.Contains("underline")
            End Get
        End Property
        Friend ReadOnly Property DefaultContentCellTextColor As Color
            Get
                ' Same order as the totals: a non-empty cellsFontColor first, then
                ' cellsFontColorPicker/color.
                If (Me.Layout.GetString("cellsFontColor", "") <> String.Empty) Then
                    Return QsAppConnector.ConvertToColor(Me.Layout.GetString("cellsFontColor", ""))
                Else
                    Return QsAppConnector.ConvertToColor(Me.Layout.GetString("cellsFontColorPicker/color", ""))
                End If
            End Get
        End Property

        Friend ReadOnly Property ContentNullValueTextColor As Color
            Get
                ' Null-value colours for content cells come from their own keys, read
                ' independently of the default content colours.
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("cellsNullValueColor", ""))
            End Get
        End Property
        Friend ReadOnly Property ContentNullValueBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("cellsNullValueBgColor", ""))
            End Get
        End Property

        ''' <summary>
        ''' Uses the same useStripesCellsBgColor key as the finance report, read here at the layout
        ''' root like every other key in this class.
        ''' </summary>
        Friend ReadOnly Property DefaultContentCellsHaveStripedBackground As Boolean
            Get
                Return Me.Layout.GetBoolean("useStripesCellsBgColor", False)
            End Get
        End Property
        ''' <summary>
        ''' Read only from cellsBackgroundColor; unlike DefaultContentCellTextColor there is no
        ''' picker fallback.
        ''' </summary>
        Friend ReadOnly Property DefaultContentCellBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("cellsBackgroundColor", ""))
            End Get
        End Property
        ''' <summary>
        ''' Read from cellsStripBackground2Color regardless of the striping flag.
        ''' </summary>
        Friend ReadOnly Property DefaultContentCellBackgroundColorOdd As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("cellsStripBackground2Color", ""))
            End Get
        End Property
        Friend ReadOnly Property DefaultContentCellTextAlignment As QsTextAlignment
            Get
                ' Same mapping as the header alignments; a missing or unknown cellsTextAlignment
                ' throws.
                Select Case Me.Layout.GetString("cellsTextAlignment", "").ToLower
                    Case "left"
                        Return QsTextAlignment.Left
                    Case "center"
                        Return QsTextAlignment.Centered
                    Case "right"
                        Return QsTextAlignment.Right
                    Case Else
                        Throw New Exception("The default content cell text alignment '" & Me.Layout.GetString("cellsTextAlignment", "") & "' is not supported.")
                End Select
            End Get
        End Property
        ''' <summary>
        ''' showCellsRowBorder sets only this flag; the width and colour below are read whatever its
        ''' value.
        ''' </summary>
        Friend ReadOnly Property ShowContentCellsBorders As Boolean
            Get
                Return Me.Layout.GetBoolean("showCellsRowBorder", False)
            End Get
        End Property
        Friend ReadOnly Property ContentCellsBorderWidth As Integer
            Get
                Return Me.Layout.GetInt32("cellsBorderWidth", 0)
            End Get
        End Property
        Friend ReadOnly Property ContentCellsBorderColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("cellsBorderColor", ""))
            End Get
        End Property

        ''' <summary>
        ''' Takes the larger of a fixed height and twice the unscaled font size. With auto height
        ''' off, rowHeight 25 and cellsFontSize 15 give Max(25, 30) = 30. With auto height on, the
        ''' fixed height stays 0, so cellsFontSize 13 gives 26.
        ''' </summary>
        Friend ReadOnly Property BodyRowHeight As Integer
            Get
                '"Bestimmte Breite"
                Dim rowHeight As Integer = 0
                '"Inhalt"
                Dim fontHeight As Integer = 0
                If (Not Me.Layout.GetBoolean("useCellsAutoHeight", False)) Then
                    rowHeight = Me.Layout.GetInt32("rowHeight", 0)
                End If
                fontHeight = Me.Layout.GetInt32("cellsFontSize", 0) * 2
                Return Math.Max(rowHeight, fontHeight)
            End Get
        End Property

        Friend ReadOnly Property UseCustomZeroValueStyles As Boolean
            Get
                ' Inverted flag: custom zero styles apply when cellsShowZeroValue is False, which
                ' is also the result when the key is missing.
                Return Not Me.Layout.GetBoolean("cellsShowZeroValue", False)
            End Get
        End Property
        Friend ReadOnly Property CustomZeroValueTextColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("cellsZeroValueColor", ""))
            End Get
        End Property
        Friend ReadOnly Property CustomZeroValueBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("cellsZeroValueBgColor", ""))
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(ByVal pApp As QsApp,
                       ByVal pHandle As Integer,
                       ByVal pInstantiationRequest As JsonRpcRequest,
                       ByVal pInstantiationResponse As JsonRpcResponse)
            MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Per-dimension colour settings, read from the dimension's own JSON rather than the
    ''' visualization layout.
    ''' </summary>
    Friend Class QsVizlibPivotTableDimension
        Inherits QsVizlibPivotTableValueProvider

#Region "Properties"

        Friend Overrides ReadOnly Property UseCustomTextColor As Boolean
            Get
                ' Inverted: a missing or False useDimensionFontColor yields True. The custom
                ' colour is therefore used unless the flag is True.
                Return Not Me.JsonObject.GetBoolean("useDimensionFontColor", False)
            End Get
        End Property
        ''' <summary>
        ''' Dimensions never apply the custom text colour to header or totals cells; both of these
        ''' overrides are fixed False.
        ''' </summary>
        Friend Overrides ReadOnly Property UseCustomTextColorForHeader As Boolean
            Get
                Return False
            End Get
        End Property
        Friend Overrides ReadOnly Property UseCustomTextColorForTotals As Boolean
            Get
                Return False
            End Get
        End Property
        Friend Overrides ReadOnly Property CustomTextColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.JsonObject.GetString("dimensionFontColor/color", ""))
            End Get
        End Property

        ''' <summary>
        ''' Same inversion as UseCustomTextColor, applied to useDimensionBgColor.
        ''' </summary>
        Friend Overrides ReadOnly Property UseCustomBackgroundColor As Boolean
            Get
                Return Not Me.JsonObject.GetBoolean("useDimensionBgColor", False)
            End Get
        End Property
        Friend Overrides ReadOnly Property UseCustomBackgroundColorForHeader As Boolean
            Get
                Return False
            End Get
        End Property
        Friend Overrides ReadOnly Property CustomBackgroundColor As Color
            Get
                ' Unlike the font colour, the background colour is read from a flat
                ' backgroundColor string rather than a nested color member.
                Return QsAppConnector.ConvertToColor(Me.JsonObject.GetString("backgroundColor", ""))
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(ByVal pJsonObject As JsonObject,
                       ByVal pDefinitionIndex As Integer,
                       ByVal pOrderedIndex As Integer)
            MyBase.New(pJsonObject, pDefinitionIndex, pOrderedIndex)
        End Sub

        ''' <summary>
        ''' Rebuilds the dimension from a plain QsDimension's JSON and both indices, so the
        ''' pivot-specific overrides above can be read for it.
        ''' </summary>
        Friend Shared Function FromDimension(ByVal pDimension As QsDimension) As QsVizlibPivotTableDimension
            Return New QsVizlibPivotTableDimension(
                pDimension.JsonObject,
                pDimension.DefinitionIndex,
                pDimension.OrderedIndex
                )
        End Function

#End Region

    End Class
End Namespace
