' Turns the styling block of a straight-table chart's JSON into a read-only theme object. The
' theme covers fonts and colours for five cell kinds (header, totals, dimension values, measure
' values and nulls), plus zebra-stripe colours and a row height. FromJsonObject reads each group
' with the same pattern and passes the results positionally to the private constructor. FromEmpty
' passes only sentinel values to that same constructor. The constructor replaces an unset font
' size with 9 and an unset row height with 1, so every instance leaves it with concrete numbers
' there. All other settings use sentinels: Integer.MinValue, String.Empty, Color.Empty and False,
' which the Has… properties test for.
Imports System.Drawing
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model
    ''' <summary>
    ''' Instances are built only through the two shared factories because the constructor is
    ''' private. No member writes a field after construction, so a theme can be passed around
    ''' without being changed.
    ''' </summary>
    Friend Class QsStraightTableTheme

        ''' <summary>
        ''' Takes 46 positional arguments: five groups of eight font settings (size, name, text
        ''' colour, background colour, style-present flag, bold, italic, underlined), then the
        ''' stripe flag, four stripe colours and the row height. Several neighbouring parameters
        ''' share a type, such as the two Colors or the four Booleans in each group, so arguments
        ''' given in the wrong order still compile.
        ''' </summary>
        Private Sub New(pHeaderFontSize As Integer, pHeaderFontName As String, pHeaderTextColor As Color, pHeaderBackgroundColor As Color, pHasHeaderFontStyle As Boolean, pHeaderBold As Boolean, pHeaderItalic As Boolean, pHeaderUnderlined As Boolean,
                                                          pTotalFontSize As Integer, pTotalFontName As String, pTotalTextColor As Color, pTotalBackgroundColor As Color, pHasTotalFontStyle As Boolean, pTotalBold As Boolean, pTotalItalic As Boolean, pTotalUnderlined As Boolean,
                                                          pDimensionFontSize As Integer, pDimensionFontName As String, pDimensionTextColor As Color, pDimensionBackgroundColor As Color, pHasDimensionFontStyle As Boolean, pDimensionBold As Boolean, pDimensionItalic As Boolean, pDimensionUnderlined As Boolean,
                                                          pMeasureFontSize As Integer, pMeasureFontName As String, pMeasureTextColor As Color, pMeasureBackgroundColor As Color, pHasMeasureFontStyle As Boolean, pMeasureBold As Boolean, pMeasureItalic As Boolean, pMeasureUnderlined As Boolean,
                                                          pNullFontSize As Integer, pNullFontName As String, pNullTextColor As Color, pNullBackgroundColor As Color, pHasNullFontStyle As Boolean, pNullBold As Boolean, pNullItalic As Boolean, pNullUnderlined As Boolean,
                                                          pHasStripes As Boolean, pOddRowTextColor As Color, pOddRowBackgroundColor As Color, pEvenRowTextColor As Color, pEventRowBackgroundColor As Color, pRowHeight As Integer)
            MyBase.New()

            ' An unset size (Integer.MinValue) becomes 9 here, and the same substitution follows
            ' for totals, dimensions, measures and nulls. Any other value, including zero or a
            ' negative number, is stored as given.
            _HeaderFontSize = If(pHeaderFontSize = Integer.MinValue, 9, pHeaderFontSize)
            _HeaderFontName = pHeaderFontName
            _HeaderTextColor = pHeaderTextColor
            _HeaderBackgroundColor = pHeaderBackgroundColor
            _HasHeaderFontStyle = pHasHeaderFontStyle
            _HeaderBold = pHeaderBold
            _HeaderItalic = pHeaderItalic
            _HeaderUnderlined = pHeaderUnderlined
            _TotalFontSize = If(pTotalFontSize = Integer.MinValue, 9, pTotalFontSize)
            _TotalFontName = pTotalFontName
            _TotalTextColor = pTotalTextColor
            _TotalBackgroundColor = pTotalBackgroundColor
            _HasTotalFontStyle = pHasTotalFontStyle
            _TotalBold = pTotalBold
            _TotalItalic = pTotalItalic
            _TotalUnderlined = pTotalUnderlined
            _DimensionFontSize = If(pDimensionFontSize = Integer.MinValue, 9, pDimensionFontSize)
            _DimensionFontName = pDimensionFontName
            _DimensionTextColor = pDimensionTextColor
            _DimensionBackgroundColor = pDimensionBackgroundColor
            _HasDimensionFontStyle = pHasDimensionFontStyle
            _DimensionBold = pDimensionBold
            _DimensionItalic = pDimensionItalic
            _DimensionUnderlined = pDimensionUnderlined
            _MeasureFontSize = If(pMeasureFontSize = Integer.MinValue, 9, pMeasureFontSize)
            _MeasureFontName = pMeasureFontName
            _MeasureTextColor = pMeasureTextColor
            _MeasureBackgroundColor = pMeasureBackgroundColor
            _HasMeasureFontStyle = pHasMeasureFontStyle
            _MeasureBold = pMeasureBold
            _MeasureItalic = pMeasureItalic
            _MeasureUnderlined = pMeasureUnderlined
            _NullFontSize = If(pNullFontSize = Integer.MinValue, 9, pNullFontSize)
            _NullFontName = pNullFontName
            _NullTextColor = pNullTextColor
            _NullBackgroundColor = pNullBackgroundColor
            _HasNullFontStyle = pHasNullFontStyle
            _NullBold = pNullBold
            _NullItalic = pNullItalic
            _NullUnderlined = pNullUnderlined
            ' Stripe colours are stored even when HasStripes is False; FromJsonObject leaves them
            ' as Color.Empty in that case.
            _HasStripes = pHasStripes
            _OddRowTextColor = pOddRowTextColor
            _OddRowBackgroundColor = pOddRowBackgroundColor
            _EvenRowTextColor = pEvenRowTextColor
            ' The argument named pEventRowBackgroundColor supplies the even-row background colour.
            _EvenRowBackgroundColor = pEventRowBackgroundColor
            ' An unset row height becomes 1. Unlike the font settings, RowHeight has no matching
            ' Has… property, so callers always get a number.
            _RowHeight = If(pRowHeight = Integer.MinValue, 1, pRowHeight)
        End Sub

#Region " Header Font "

        ''' <summary>
        ''' Field initialisers set the sentinel values, but the constructor assigns every field
        ''' afterwards, so these defaults are overwritten on every construction path.
        ''' </summary>
        Private _HeaderFontSize As Integer = Integer.MinValue

        Friend ReadOnly Property HeaderFontSize As Integer
            Get
                Return _HeaderFontSize
            End Get
        End Property

        Friend ReadOnly Property HasHeaderFontSize As Boolean
            Get
                Return Me.HeaderFontSize <> Integer.MinValue
            End Get
        End Property

        ''' <summary>
        ''' An empty font name means no font family was given.
        ''' </summary>
        Private _HeaderFontName As String = String.Empty

        Friend ReadOnly Property HeaderFontName As String
            Get
                Return _HeaderFontName
            End Get
        End Property

        ''' <summary>
        ''' In Visual Basic, comparing Nothing with String.Empty using &lt;&gt; yields False, so a
        ''' name of Nothing also reports as absent.
        ''' </summary>
        Friend ReadOnly Property HasHeaderFontName As Boolean
            Get
                Return Me.HeaderFontName <> String.Empty
            End Get
        End Property

        Private _HeaderTextColor As Color = Color.Empty

        Friend ReadOnly Property HeaderTextColor As Color
            Get
                Return _HeaderTextColor
            End Get
        End Property

        ''' <summary>
        ''' Color.IsEmpty is true only for Color.Empty itself. A colour that was explicitly set,
        ''' even one with all ARGB components zero, still counts as present.
        ''' </summary>
        Friend ReadOnly Property HasHeaderTextColor As Boolean
            Get
                Return Not Me.HeaderTextColor.IsEmpty
            End Get
        End Property

        Private _HeaderBackgroundColor As Color = Color.Empty

        Friend ReadOnly Property HeaderBackgroundColor As Color
            Get
                Return _HeaderBackgroundColor
            End Get
        End Property

        Friend ReadOnly Property HasHeaderBackgroundColor As Boolean
            Get
                Return Not Me.HeaderBackgroundColor.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' True whenever the JSON contained a fontStyle array, even an empty one. This lets callers
        ''' tell "styles given, none active" apart from "no style information" before trusting the
        ''' three flags below.
        ''' </summary>
        Private _HasHeaderFontStyle As Boolean = False

        Friend ReadOnly Property HasHeaderFontStyle As Boolean
            Get
                Return _HasHeaderFontStyle
            End Get
        End Property

        ''' <summary>
        ''' Becomes True only when the header fontStyle array contained the exact string "bold";
        ''' otherwise it keeps its False default.
        ''' </summary>
        Private _HeaderBold As Boolean = False

        Friend ReadOnly Property HeaderBold As Boolean
            Get
                Return _HeaderBold
            End Get
        End Property

        Private _HeaderItalic As Boolean = False

        Friend ReadOnly Property HeaderItalic As Boolean
            Get
                Return _HeaderItalic
            End Get
        End Property

        Private _HeaderUnderlined As Boolean = False

        Friend ReadOnly Property HeaderUnderlined As Boolean
            Get
                Return _HeaderUnderlined
            End Get
        End Property

#End Region

#Region " Total Font "

        ''' <summary>
        ''' The totals group mirrors the header layout field for field. It is filled from the
        ''' totalValues keys of the JSON.
        ''' </summary>
        Private _TotalFontSize As Integer = Integer.MinValue

        Friend ReadOnly Property TotalFontSize As Integer
            Get
                Return _TotalFontSize
            End Get
        End Property

        Friend ReadOnly Property HasTotalFontSize As Boolean
            Get
                Return Me.TotalFontSize <> Integer.MinValue
            End Get
        End Property

        Private _TotalFontName As String = String.Empty

        Friend ReadOnly Property TotalFontName As String
            Get
                Return _TotalFontName
            End Get
        End Property

        Friend ReadOnly Property HasTotalFontName As Boolean
            Get
                Return Me.TotalFontName <> String.Empty
            End Get
        End Property

        Private _TotalTextColor As Color = Color.Empty

        Friend ReadOnly Property TotalTextColor As Color
            Get
                Return _TotalTextColor
            End Get
        End Property

        Friend ReadOnly Property HasTotalTextColor As Boolean
            Get
                Return Not Me.TotalTextColor.IsEmpty
            End Get
        End Property

        Private _TotalBackgroundColor As Color = Color.Empty

        Friend ReadOnly Property TotalBackgroundColor As Color
            Get
                Return _TotalBackgroundColor
            End Get
        End Property

        Friend ReadOnly Property HasTotalBackgroundColor As Boolean
            Get
                Return Not Me.TotalBackgroundColor.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Set under the same rule as the header flag: True once a totalValues/fontStyle array
        ''' exists, whatever it holds.
        ''' </summary>
        Private _HasTotalFontStyle As Boolean = False

        Friend ReadOnly Property HasTotalFontStyle As Boolean
            Get
                Return _HasTotalFontStyle
            End Get
        End Property

        Private _TotalBold As Boolean = False

        Friend ReadOnly Property TotalBold As Boolean
            Get
                Return _TotalBold
            End Get
        End Property

        Private _TotalItalic As Boolean = False

        Friend ReadOnly Property TotalItalic As Boolean
            Get
                Return _TotalItalic
            End Get
        End Property

        Private _TotalUnderlined As Boolean = False

        Friend ReadOnly Property TotalUnderlined As Boolean
            Get
                Return _TotalUnderlined
            End Get
        End Property

#End Region

#Region " Dimension Font "

        ''' <summary>
        ''' The dimension-value group has the same structure, filled from the dimensionValues keys.
        ''' </summary>
        Private _DimensionFontSize As Integer = Integer.MinValue

        Friend ReadOnly Property DimensionFontSize As Integer
            Get
                Return _DimensionFontSize
            End Get
        End Property

        Friend ReadOnly Property HasDimensionFontSize As Boolean
            Get
                Return Me.DimensionFontSize <> Integer.MinValue
            End Get
        End Property

        Private _DimensionFontName As String = String.Empty

        Friend ReadOnly Property DimensionFontName As String
            Get
                Return _DimensionFontName
            End Get
        End Property

        Friend ReadOnly Property HasDimensionFontName As Boolean
            Get
                Return Me.DimensionFontName <> String.Empty
            End Get
        End Property

        Private _DimensionTextColor As Color = Color.Empty

        Friend ReadOnly Property DimensionTextColor As Color
            Get
                Return _DimensionTextColor
            End Get
        End Property

        Friend ReadOnly Property HasDimensionTextColor As Boolean
            Get
                Return Not Me.DimensionTextColor.IsEmpty
            End Get
        End Property

        Private _DimensionBackgroundColor As Color = Color.Empty

        Friend ReadOnly Property DimensionBackgroundColor As Color
            Get
                Return _DimensionBackgroundColor
            End Get
        End Property

        Friend ReadOnly Property HasDimensionBackgroundColor As Boolean
            Get
                Return Not Me.DimensionBackgroundColor.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Set to True once a dimensionValues/fontStyle array exists, even if none of its entries
        ''' is a recognised style.
        ''' </summary>
        Private _HasDimensionFontStyle As Boolean = False

        Friend ReadOnly Property HasDimensionFontStyle As Boolean
            Get
                Return _HasDimensionFontStyle
            End Get
        End Property

        Private _DimensionBold As Boolean = False

        Friend ReadOnly Property DimensionBold As Boolean
            Get
                Return _DimensionBold
            End Get
        End Property

        Private _DimensionItalic As Boolean = False

        Friend ReadOnly Property DimensionItalic As Boolean
            Get
                Return _DimensionItalic
            End Get
        End Property

        Private _DimensionUnderlined As Boolean = False

        Friend ReadOnly Property DimensionUnderlined As Boolean
            Get
                Return _DimensionUnderlined
            End Get
        End Property

#End Region

#Region " Measure Font "

        ''' <summary>
        ''' The measure-value group has the same structure, filled from the measureValues keys.
        ''' </summary>
        Private _MeasureFontSize As Integer = Integer.MinValue

        Friend ReadOnly Property MeasureFontSize As Integer
            Get
                Return _MeasureFontSize
            End Get
        End Property

        Friend ReadOnly Property HasMeasureFontSize As Boolean
            Get
                Return Me.MeasureFontSize <> Integer.MinValue
            End Get
        End Property

        Private _MeasureFontName As String = String.Empty

        Friend ReadOnly Property MeasureFontName As String
            Get
                Return _MeasureFontName
            End Get
        End Property

        Friend ReadOnly Property HasMeasureFontName As Boolean
            Get
                Return Me.MeasureFontName <> String.Empty
            End Get
        End Property

        Private _MeasureTextColor As Color = Color.Empty

        Friend ReadOnly Property MeasureTextColor As Color
            Get
                Return _MeasureTextColor
            End Get
        End Property

        Friend ReadOnly Property HasMeasureTextColor As Boolean
            Get
                Return Not Me.MeasureTextColor.IsEmpty
            End Get
        End Property

        Private _MeasureBackgroundColor As Color = Color.Empty

        Friend ReadOnly Property MeasureBackgroundColor As Color
            Get
                Return _MeasureBackgroundColor
            End Get
        End Property

        Friend ReadOnly Property HasMeasureBackgroundColor As Boolean
            Get
                Return Not Me.MeasureBackgroundColor.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' For measures, a missing fontStyle array leaves this flag False and all three style flags
        ''' False as well.
        ''' </summary>
        Private _HasMeasureFontStyle As Boolean = False

        Friend ReadOnly Property HasMeasureFontStyle As Boolean
            Get
                Return _HasMeasureFontStyle
            End Get
        End Property

        Private _MeasureBold As Boolean = False

        Friend ReadOnly Property MeasureBold As Boolean
            Get
                Return _MeasureBold
            End Get
        End Property

        Private _MeasureItalic As Boolean = False

        Friend ReadOnly Property MeasureItalic As Boolean
            Get
                Return _MeasureItalic
            End Get
        End Property

        Private _MeasureUnderlined As Boolean = False

        Friend ReadOnly Property MeasureUnderlined As Boolean
            Get
                Return _MeasureUnderlined
            End Get
        End Property

#End Region

#Region " Null Font "

        ''' <summary>
        ''' The null-value group has the same structure, filled from the nullValues keys.
        ''' </summary>
        Private _NullFontSize As Integer = Integer.MinValue

        Friend ReadOnly Property NullFontSize As Integer
            Get
                Return _NullFontSize
            End Get
        End Property

        Friend ReadOnly Property HasNullFontSize As Boolean
            Get
                Return Me.NullFontSize <> Integer.MinValue
            End Get
        End Property

        Private _NullFontName As String = String.Empty

        Friend ReadOnly Property NullFontName As String
            Get
                Return _NullFontName
            End Get
        End Property

        Friend ReadOnly Property HasNullFontName As Boolean
            Get
                Return Me.NullFontName <> String.Empty
            End Get
        End Property

        Private _NullTextColor As Color = Color.Empty

        Friend ReadOnly Property NullTextColor As Color
            Get
                Return _NullTextColor
            End Get
        End Property

        Friend ReadOnly Property HasNullTextColor As Boolean
            Get
                Return Not Me.NullTextColor.IsEmpty
            End Get
        End Property

        Private _NullBackgroundColor As Color = Color.Empty

        Friend ReadOnly Property NullBackgroundColor As Color
            Get
                Return _NullBackgroundColor
            End Get
        End Property

        Friend ReadOnly Property HasNullBackgroundColor As Boolean
            Get
                Return Not Me.NullBackgroundColor.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Set to True once a nullValues/fontStyle array exists, regardless of its contents.
        ''' </summary>
        Private _HasNullFontStyle As Boolean = False

        Friend ReadOnly Property HasNullFontStyle As Boolean
            Get
                Return _HasNullFontStyle
            End Get
        End Property

        Private _NullBold As Boolean = False

        Friend ReadOnly Property NullBold As Boolean
            Get
                Return _NullBold
            End Get
        End Property

        Private _NullItalic As Boolean = False

        Friend ReadOnly Property NullItalic As Boolean
            Get
                Return _NullItalic
            End Get
        End Property

        Private _NullUnderlined As Boolean = False

        Friend ReadOnly Property NullUnderlined As Boolean
            Get
                Return _NullUnderlined
            End Get
        End Property

#End Region

#Region " Grid Stripes "

        ''' <summary>
        ''' Holds the grid/zebraStripes/show flag. When it is False, all four stripe colours below
        ''' stay Color.Empty, so their Has… properties report False as well.
        ''' </summary>
        Private _HasStripes As Boolean = False

        Friend ReadOnly Property HasStripes As Boolean
            Get
                Return _HasStripes
            End Get
        End Property

        ''' <summary>
        ''' Filled from the odd-row text colour key, and only when stripes are shown.
        ''' </summary>
        Private _OddRowTextColor As Color = Color.Empty

        Friend ReadOnly Property OddRowTextColor As Color
            Get
                Return _OddRowTextColor
            End Get
        End Property

        Friend ReadOnly Property HasOddRowTextColor As Boolean
            Get
                Return Not Me.OddRowTextColor.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Filled from the odd-row background key, only when stripes are shown.
        ''' </summary>
        Private _OddRowBackgroundColor As Color = Color.Empty

        Friend ReadOnly Property OddRowBackgroundColor As Color
            Get
                Return _OddRowBackgroundColor
            End Get
        End Property

        Friend ReadOnly Property HasOddRowBackgroundColor As Boolean
            Get
                Return Not Me.OddRowBackgroundColor.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Filled from the even-row text colour key, only when stripes are shown.
        ''' </summary>
        Private _EvenRowTextColor As Color = Color.Empty

        Friend ReadOnly Property EvenRowTextColor As Color
            Get
                Return _EvenRowTextColor
            End Get
        End Property

        Friend ReadOnly Property HasEvenRowTextColor As Boolean
            Get
                Return Not Me.EvenRowTextColor.IsEmpty
            End Get
        End Property

        ''' <summary>
        ''' Filled from the even-row background key, only when stripes are shown.
        ''' </summary>
        Private _EvenRowBackgroundColor As Color = Color.Empty

        Friend ReadOnly Property EvenRowBackgroundColor As Color
            Get
                Return _EvenRowBackgroundColor
            End Get
        End Property

        Friend ReadOnly Property HasEvenRowBackgroundColor As Boolean
            Get
                Return Not Me.EvenRowBackgroundColor.IsEmpty
            End Get
        End Property

#End Region

#Region " Content "

        ''' <summary>
        ''' The content/rowHeight value is taken as the JSON supplies it, with no unit conversion.
        ''' Integer.MinValue here becomes 1 in the constructor.
        ''' </summary>
        Private _RowHeight As Integer = Integer.MinValue

        Friend ReadOnly Property RowHeight As Integer
            Get
                Return _RowHeight
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Every argument is a sentinel. After the constructor's substitutions, the result has font
        ''' size 9 in all five groups, row height 1, stripes off, and every name, colour and style
        ''' flag unset.
        ''' </summary>
        Friend Shared Function FromEmpty() As QsStraightTableTheme
            ' The argument order must stay in step with the constructor's parameter list; the same
            ' applies to the call at the end of FromJsonObject.
            Return New QsStraightTableTheme(Integer.MinValue, String.Empty, Color.Empty, Color.Empty, False, False, False, False,
                                          Integer.MinValue, String.Empty, Color.Empty, Color.Empty, False, False, False, False,
                                          Integer.MinValue, String.Empty, Color.Empty, Color.Empty, False, False, False, False,
                                          Integer.MinValue, String.Empty, Color.Empty, Color.Empty, False, False, False, False,
                                          Integer.MinValue, String.Empty, Color.Empty, Color.Empty, False, False, False, False,
                                          False, Color.Empty, Color.Empty, Color.Empty, Color.Empty, Integer.MinValue)
        End Function

        ''' <summary>
        ''' Each of the five font groups is read with the same four steps: size, family, two
        ''' colours, then the style array. Stripe colours are read only if stripes are shown, and
        ''' the row height is read last. Each missing key leaves that value at its sentinel, and the
        ''' constructor later turns the sentinel sizes into concrete values.
        ''' </summary>
        Friend Shared Function FromJsonObject(pObject As JsonObject) As QsStraightTableTheme
            ' Header Font
            Dim headerFontSize As Integer = Integer.MinValue
            ' The size arrives as text with a px unit. It is passed String.Empty as the second
            ' argument, so an empty result means no size was supplied.
            Dim headerFontSizeString As String = pObject.GetString("header/fontSize", String.Empty)
            If headerFontSizeString <> String.Empty Then
                ' Strips "px" and then relies on implicit conversion: the string becomes a Double,
                ' is multiplied by 0.75 (pixels to points at 96 versus 72 per inch), and is
                ' narrowed to Integer with round-half-to-even. For example, "12px" gives 9, "13px"
                ' gives 9.75 and becomes 10, and "14px" gives 10.5 and becomes 10. Any other unit
                ' text is left in the string, and the conversion then throws InvalidCastException.
                headerFontSize = headerFontSizeString.Replace("px", String.Empty) * 0.75
            End If
            ' The family name is stored exactly as read, with no trimming or validation. A missing
            ' key gives an empty name.
            Dim headerFontName As String = pObject.GetString("header/fontFamily", "")
            ' Colours are read from the nested color property of fontColor and background, not
            ' from the parent objects.
            Dim headerTextColorString As String = pObject.GetString("header/fontColor/color", "")
            Dim headerTextColor As Color = Color.Empty
            If headerTextColorString <> String.Empty Then
                ' QsAppConnector.ConvertToColor is called only for a non-empty string, so an
                ' absent colour stays Color.Empty. That is what the Has…Color properties test.
                headerTextColor = QsAppConnector.ConvertToColor(headerTextColorString)
            End If
            Dim headerBackgroundColorString As String = pObject.GetString("header/background/color", "")
            Dim headerBackgoundColor As Color = Color.Empty
            If headerBackgroundColorString <> String.Empty Then
                headerBackgoundColor = QsAppConnector.ConvertToColor(headerBackgroundColorString)
            End If
            ' GetArray is passed Nothing as the second argument, so the If below can tell an
            ' absent array from a present one.
            Dim headerFontStyle As JsonArray = pObject.GetArray("header/fontStyle", Nothing)
            Dim hasHeaderFontStyle As Boolean = False
            Dim headerBold As Boolean = False
            Dim headerItalic As Boolean = False
            Dim headerUnderlined As Boolean = False
            If headerFontStyle IsNot Nothing Then
                ' Marks the style as supplied as soon as the array exists, before looking at its
                ' contents. An empty array therefore yields True here, with all three flags False.
                hasHeaderFontStyle = True
                For Each fontStyle In headerFontStyle
                    ' Each entry is compared with lowercase literals using case-sensitive
                    ' equality. Unrecognised entries are ignored, repeated entries leave a flag
                    ' True, and one entry can match at most one of the three tests.
                    If fontStyle.GetString = "bold" Then headerBold = True
                    If fontStyle.GetString = "italic" Then headerItalic = True
                    If fontStyle.GetString = "underline" Then headerUnderlined = True
                Next
            End If

            ' Total Font
            Dim totalFontSize As Integer = Integer.MinValue
            ' The totals group repeats the header steps against the totalValues keys, including
            ' the px-to-point conversion.
            Dim totalFontSizeString As String = pObject.GetString("totalValues/fontSize", String.Empty)
            If totalFontSizeString <> String.Empty Then
                ' The same conversion as for the header: "16px" becomes 12.
                totalFontSize = totalFontSizeString.Replace("px", String.Empty) * 0.75
            End If
            Dim totalFontName As String = pObject.GetString("totalValues/fontFamily", "")
            Dim totalTextColorString As String = pObject.GetString("totalValues/fontColor/color", "")
            Dim totalTextColor As Color = Color.Empty
            If totalTextColorString <> String.Empty Then
                totalTextColor = QsAppConnector.ConvertToColor(totalTextColorString)
            End If
            Dim totalBackgroundColorString As String = pObject.GetString("totalValues/background/color", "")
            Dim totalBackgoundColor As Color = Color.Empty
            If totalBackgroundColorString <> String.Empty Then
                totalBackgoundColor = QsAppConnector.ConvertToColor(totalBackgroundColorString)
            End If
            ' An absent totalValues/fontStyle array leaves all four style values False.
            Dim totalFontStyle As JsonArray = pObject.GetArray("totalValues/fontStyle", Nothing)
            Dim hasTotalFontStyle As Boolean = False
            Dim totalBold As Boolean = False
            Dim totalItalic As Boolean = False
            Dim totalUnderlined As Boolean = False
            If totalFontStyle IsNot Nothing Then
                hasTotalFontStyle = True
                For Each fontStyle In totalFontStyle
                    If fontStyle.GetString = "bold" Then totalBold = True
                    If fontStyle.GetString = "italic" Then totalItalic = True
                    If fontStyle.GetString = "underline" Then totalUnderlined = True
                Next
            End If

            ' Dimension Font
            Dim dimensionFontSize As Integer = Integer.MinValue
            ' The dimension-value group repeats the header steps against the dimensionValues keys.
            Dim dimensionFontSizeString As String = pObject.GetString("dimensionValues/fontSize", String.Empty)
            If dimensionFontSizeString <> String.Empty Then
                ' Pixel sizes become points here too: "11px" gives 8.25, which becomes 8.
                dimensionFontSize = dimensionFontSizeString.Replace("px", String.Empty) * 0.75
            End If
            Dim dimensionFontName As String = pObject.GetString("dimensionValues/fontFamily", "")
            Dim dimensionTextColorString As String = pObject.GetString("dimensionValues/fontColor/color", "")
            Dim dimensionTextColor As Color = Color.Empty
            If dimensionTextColorString <> String.Empty Then
                dimensionTextColor = QsAppConnector.ConvertToColor(dimensionTextColorString)
            End If
            Dim dimensionBackgroundColorString As String = pObject.GetString("dimensionValues/background/color", "")
            Dim dimensionBackgoundColor As Color = Color.Empty
            If dimensionBackgroundColorString <> String.Empty Then
                dimensionBackgoundColor = QsAppConnector.ConvertToColor(dimensionBackgroundColorString)
            End If
            ' An absent dimensionValues/fontStyle array leaves all four style values False.
            Dim dimensionFontStyle As JsonArray = pObject.GetArray("dimensionValues/fontStyle", Nothing)
            Dim hasDimensionFontStyle As Boolean = False
            Dim dimensionBold As Boolean = False
            Dim dimensionItalic As Boolean = False
            Dim dimensionUnderlined As Boolean = False
            If dimensionFontStyle IsNot Nothing Then
                hasDimensionFontStyle = True
                For Each fontStyle In dimensionFontStyle
                    If fontStyle.GetString = "bold" Then dimensionBold = True
                    If fontStyle.GetString = "italic" Then dimensionItalic = True
                    If fontStyle.GetString = "underline" Then dimensionUnderlined = True
                Next
            End If

            ' Measure Font
            Dim measureFontSize As Integer = Integer.MinValue
            ' The measure-value group repeats the header steps against the measureValues keys.
            Dim measureFontSizeString As String = pObject.GetString("measureValues/fontSize", String.Empty)
            If measureFontSizeString <> String.Empty Then
                ' The same conversion: "15px" gives 11.25, which becomes 11.
                measureFontSize = measureFontSizeString.Replace("px", String.Empty) * 0.75
            End If
            Dim measureFontName As String = pObject.GetString("measureValues/fontFamily", "")
            Dim measureTextColorString As String = pObject.GetString("measureValues/fontColor/color", "")
            Dim measureTextColor As Color = Color.Empty
            If measureTextColorString <> String.Empty Then
                measureTextColor = QsAppConnector.ConvertToColor(measureTextColorString)
            End If
            Dim measureBackgroundColorString As String = pObject.GetString("measureValues/background/color", "")
            Dim measureBackgoundColor As Color = Color.Empty
            If measureBackgroundColorString <> String.Empty Then
                measureBackgoundColor = QsAppConnector.ConvertToColor(measureBackgroundColorString)
            End If
            Dim measureFontStyle As JsonArray = pObject.GetArray("measureValues/fontStyle", Nothing)
            ' Bug in Qlik Sense. If all parameters are set to standard: $Name Style : Standard
            ' The JSON does not contain the fontStyle: array. As a default all Font Styles would be false normally. 
            Dim hasMeasureFontStyle As Boolean = False
            Dim measureBold As Boolean = False
            Dim measureItalic As Boolean = False
            Dim measureUnderlined As Boolean = False
            ' Follows the same rule as the other groups, so measure styles depend entirely on
            ' whether the array was present.
            If measureFontStyle IsNot Nothing Then
                hasMeasureFontStyle = True
                For Each fontStyle In measureFontStyle
                    If fontStyle.GetString = "bold" Then measureBold = True
                    If fontStyle.GetString = "italic" Then measureItalic = True
                    If fontStyle.GetString = "underline" Then measureUnderlined = True
                Next
            End If

            ' Null Font
            Dim nullFontSize As Integer = Integer.MinValue
            ' The null-value group repeats the header steps against the nullValues keys.
            Dim nullFontSizeString As String = pObject.GetString("nullValues/fontSize", String.Empty)
            If nullFontSizeString <> String.Empty Then
                ' The same conversion: "10px" gives 7.5, which rounds to even and becomes 8.
                nullFontSize = nullFontSizeString.Replace("px", String.Empty) * 0.75
            End If
            Dim nullFontName As String = pObject.GetString("nullValues/fontFamily", "")
            Dim nullTextColorString As String = pObject.GetString("nullValues/fontColor/color", "")
            Dim nullTextColor As Color = Color.Empty
            If nullTextColorString <> String.Empty Then
                nullTextColor = QsAppConnector.ConvertToColor(nullTextColorString)
            End If
            Dim nullBackgroundColorString As String = pObject.GetString("nullValues/background/color", "")
            Dim nullBackgoundColor As Color = Color.Empty
            If nullBackgroundColorString <> String.Empty Then
                nullBackgoundColor = QsAppConnector.ConvertToColor(nullBackgroundColorString)
            End If
            ' An absent nullValues/fontStyle array leaves all four style values False.
            Dim nullFontStyle As JsonArray = pObject.GetArray("nullValues/fontStyle", Nothing)
            Dim hasNullFontStyle As Boolean = False
            Dim nullBold As Boolean = False
            Dim nullItalic As Boolean = False
            Dim nullUnderlined As Boolean = False
            If nullFontStyle IsNot Nothing Then
                hasNullFontStyle = True
                For Each fontStyle In nullFontStyle
                    If fontStyle.GetString = "bold" Then nullBold = True
                    If fontStyle.GetString = "italic" Then nullItalic = True
                    If fontStyle.GetString = "underline" Then nullUnderlined = True
                Next
            End If

            ' Grid Stripes
            Dim gridShowZebraStripes As Boolean = pObject.GetBoolean("grid/zebraStripes/show", False)
            ' The four colour strings are declared outside the If but only assigned and read
            ' inside it. Their Nothing starting value is never compared.
            Dim oddRowTextColorString As String = Nothing
            Dim oddRowTextColor As Color = Color.Empty
            Dim oddRowBackgroundColorString As String = Nothing
            Dim oddRowBackgroundColor As Color = Color.Empty
            Dim evenRowTextColorString As String = Nothing
            Dim evenRowTextColor As Color = Color.Empty
            Dim evenRowBackgroundColorString As String = Nothing
            Dim evenRowBackgroundColor As Color = Color.Empty
            ' Stripe colours are read only when the show flag is True. Any colours present in the
            ' JSON while stripes are hidden are ignored.
            If gridShowZebraStripes Then
                ' Text colours come from color/odd and color/even, and backgrounds from
                ' background/odd and background/even, each one level deeper under its own color
                ' key.
                oddRowTextColorString = pObject.GetString("grid/zebraStripes/color/odd/color", String.Empty)
                If oddRowTextColorString <> String.Empty Then
                    oddRowTextColor = QsAppConnector.ConvertToColor(oddRowTextColorString)
                End If
                ' An empty odd-row background string leaves Color.Empty, the same as when the key
                ' is missing.
                oddRowBackgroundColorString = pObject.GetString("grid/zebraStripes/background/odd/color", String.Empty)
                If oddRowBackgroundColorString <> String.Empty Then
                    oddRowBackgroundColor = QsAppConnector.ConvertToColor(oddRowBackgroundColorString)
                End If
                ' The even-row text colour is converted only when non-empty, like the odd-row
                ' value above.
                evenRowTextColorString = pObject.GetString("grid/zebraStripes/color/even/color", String.Empty)
                If evenRowTextColorString <> String.Empty Then
                    evenRowTextColor = QsAppConnector.ConvertToColor(evenRowTextColorString)
                End If
                ' The even-row background colour is converted only when non-empty, like the
                ' odd-row value above.
                evenRowBackgroundColorString = pObject.GetString("grid/zebraStripes/background/even/color", String.Empty)
                If evenRowBackgroundColorString <> String.Empty Then
                    evenRowBackgroundColor = QsAppConnector.ConvertToColor(evenRowBackgroundColorString)
                End If
            End If

            ' Content
            Dim rowHeight As Integer = pObject.GetInt32("content/rowHeight", Integer.MinValue)

            ' rowHeight comes from GetInt32 with Integer.MinValue as the fallback. The five font
            ' sizes are either converted point values or Integer.MinValue, which the constructor
            ' turns into 9 and 1 respectively. The arguments follow the constructor's parameter
            ' order exactly.
            Return New QsStraightTableTheme(headerFontSize, headerFontName, headerTextColor, headerBackgoundColor, hasHeaderFontStyle, headerBold, headerItalic, headerUnderlined,
                                           totalFontSize, totalFontName, totalTextColor, totalBackgoundColor, hasTotalFontStyle, totalBold, totalItalic, totalUnderlined,
                                           dimensionFontSize, dimensionFontName, dimensionTextColor, dimensionBackgoundColor, hasDimensionFontStyle, dimensionBold, dimensionItalic, dimensionUnderlined,
                                           measureFontSize, measureFontName, measureTextColor, measureBackgoundColor, hasMeasureFontStyle, measureBold, measureItalic, measureUnderlined,
                                           nullFontSize, nullFontName, nullTextColor, nullBackgoundColor, hasNullFontStyle, nullBold, nullItalic, nullUnderlined,
                                           gridShowZebraStripes, oddRowTextColor, oddRowBackgroundColor, evenRowTextColor, evenRowBackgroundColor, rowHeight)
        End Function

    End Class

End Namespace
