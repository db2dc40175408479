' Reads the table-wide styling of a Vizlib table visualization from its layout JSON. This covers
' header, body row and totals settings for fonts, colors, sizes, alignment and borders, each
' fetched by a slash-separated path under props. Every getter reads the layout on each call and
' caches nothing. Text options map to QsTextAlignment, LineType or QsTotalsPosition through
' case-insensitive Select Case blocks that throw on unknown text, so reading one of those
' properties can fail if the layout holds an unexpected value. Styling of individual value
' providers is read by QsVizlibTableValueProvider instead.
Imports System.Drawing
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
    Friend Class QsVizlibTable : Inherits QsVisualization

#Region "Properties"
        'Header props

        Friend ReadOnly Property HeaderTextColor As Color
            Get
                ' The layout color is used only when customFontColor is explicitly true. Otherwise
                ' a fixed mid gray (128,128,128) is returned, and any stored fontColor is ignored.
                If Layout.GetBoolean("props/header/customFontColor", False) = True Then
                    Return QsAppConnector.ConvertToColor(Layout.GetString("props/header/fontColor", ""))

                Else
                    Return Color.FromArgb(128, 128, 128)

                End If

            End Get

        End Property

        Friend ReadOnly Property HeaderBackgroundColor As Color
            Get
                ' Unlike HeaderTextColor, the header background color has no enabling flag and is
                ' converted straight from the layout.
                Return QsAppConnector.ConvertToColor(Layout.GetString("props/header/headerBackgroundColor", ""))
            End Get

        End Property

        Friend ReadOnly Property HeaderFontSize As Integer

            Get
                ' The integer size is multiplied by the Decimal 0.75 and converted back to
                ' Integer, which rounds to the nearest value with ties going to even: 16 gives 12,
                ' 14 gives 10.5 and then 10, and 18 gives 13.5 and then 14.
                Return (Layout.GetInt32("props/header/fontsize", 0) * 0.75D)

            End Get

        End Property

        Friend ReadOnly Property HeaderFontBold As Boolean
            Get
                ' Header style flags come from substring searches on the lowercased fontStyle
                ' text, so a single string that contains both bold and italic turns on both flags.
                Return Layout.GetString("props/header/fontStyle", "").ToLower.Contains("bold")

            End Get

        End Property

        Friend ReadOnly Property HeaderFontItalic As Boolean

            Get
                Return Layout.GetString("props/header/fontStyle", "").ToLower.Contains("italic")

            End Get

        End Property

        Friend ReadOnly Property HeaderFontUnderline As Boolean


            Get
                Return Layout.GetString("props/header/fontStyle", "").ToLower.Contains("underline")


            End Get

        End Property

        Friend ReadOnly Property HeaderFontName As String

            Get
                ' The value custom selects the separately stored customfontfamily text. Any other
                ' value is treated as a comma-separated font list and reduced to its first family
                ' name.
                Select Case Layout.GetString("props/header/fontfamily", "")
                    Case "custom"
                        Return Layout.GetString("props/header/customfontfamily", "")

                    Case Else
                        ' Double quotes are removed, the list is split at commas, and single
                        ' quotes are stripped from the first entry; for example, "Foo Bar",
                        ' sans-serif becomes Foo Bar.
                        Return Layout.GetString("props/header/fontfamily", "").Replace(Chr(34), String.Empty).Split(",").First.Replace("'", String.Empty)

                End Select

            End Get

        End Property

        Friend ReadOnly Property DefaultHeaderTextAlignment As QsTextAlignment

            Get
                ' Any value other than left, center or right, compared case-insensitively, throws
                ' an exception that includes the offending text.
                Select Case Layout.GetString("props/header/textalignment", "").ToLower
                    Case "left"
                        Return QsTextAlignment.Left


                    Case "center"
                        Return QsTextAlignment.Centered

                    Case "right"
                        Return QsTextAlignment.Right

                    Case Else
                        Throw New Exception("The header text alignment '" & Layout.GetString("props/header/textalignment", "") & "' is not supported.")

                End Select

            End Get

        End Property

        Friend ReadOnly Property HasHeaderBorders As Boolean

            Get
                Return Layout.GetBoolean("props/header/showBorder", False)

            End Get

        End Property


        Friend ReadOnly Property HeaderBorderWidth As Integer

            Get
                ' The border width and color are read independently of HasHeaderBorders and the
                ' per-side flags, and the width is returned as stored.
                Return Layout.GetInt32("props/header/borderSize", 0)

            End Get
        End Property

        Friend ReadOnly Property HeaderBorderColor As Color
            Get
                Return (QsAppConnector.ConvertToColor(Layout.GetString("props/header/borderColor", "")))

            End Get

        End Property

        Friend ReadOnly Property HasTopHeaderBorder As Boolean

            Get
                Return Layout.GetBoolean("props/header/bordertop", False)

            End Get

        End Property


        Friend ReadOnly Property HasBottomHeaderBorder As Boolean

            Get
                Return Layout.GetBoolean("props/header/borderbottom", False)

            End Get

        End Property

        Friend ReadOnly Property HasLeftHeaderBorder As Boolean

            Get
                Return Layout.GetBoolean("props/header/borderleft", False)


            End Get

        End Property

        Friend ReadOnly Property HasRightHeaderBorder As Boolean

            Get
                Return Layout.GetBoolean("props/header/borderright", False)

            End Get

        End Property

        Friend ReadOnly Property HasInnerHeaderBorders As Boolean

            Get
                ' Inner header borders need both borderImportant and bordermiddle to be true;
                ' either flag on its own gives False.
                Return Layout.GetBoolean("props/header/borderImportant", False) AndAlso Layout.GetBoolean("props/header/bordermiddle", False)

            End Get

        End Property

        Friend ReadOnly Property HeaderBorderStyle As LineType

            Get
                ' Maps the four border styles to LineType, with double becoming DoubleSolid, and
                ' throws on any other text.
                Select Case Layout.GetString("props/header/borderStyle", "").ToLower
                    Case "solid"
                        Return LineType.SingleSolid


                    Case "dotted"
                        Return LineType.SingleDotted

                    Case "dashed"
                        Return LineType.SingleDashed

                    Case "double"
                        Return LineType.DoubleSolid

                    Case Else
                        Throw New Exception("The header border type '" & Layout.GetString("props/header/borderStyle", "") & "' is not supported.")

                End Select

            End Get

        End Property

        'Body rows properties
        Friend ReadOnly Property UseBodyRowAutoHeight As Boolean

            Get
                Return Layout.GetBoolean("props/rows/useAutoHeight", False)

            End Get

        End Property

        Friend ReadOnly Property CustomBodyRowHeight As Integer

            Get
                ' The row height is returned as stored and is not scaled by 0.75 the way the font
                ' sizes are.
                Return Layout.GetInt32("props/rows/height", 0)

            End Get

        End Property

        Friend ReadOnly Property BodyFontSize As Integer

            Get
                ' Uses the same three-quarter scaling and rounding as HeaderFontSize, so 12 gives
                ' 9.
                Return (Layout.GetInt32("props/rows/fontsize", 0) * 0.75D)

            End Get

        End Property

        Friend ReadOnly Property BodyFontName As String

            Get
                Select Case Layout.GetString("props/rows/fontfamily", "")
                    Case "custom"
                        Return Layout.GetString("props/rows/customfontfamily", "")

                    Case Else
                        ' Applies the same font-list reduction as HeaderFontName to the rows font
                        ' family.
                        Return Layout.GetString("props/rows/fontfamily", "").Replace(Chr(34), String.Empty).Split(",").First.Replace("'", String.Empty)

                End Select

            End Get

        End Property

        Friend ReadOnly Property BodyTextBold As Boolean

            Get
                ' Unlike the header styles, the body fontstyle text is not lowercased, so matching
                ' bold, italic and underline is case-sensitive. The key here is the lowercase
                ' fontstyle, while the header uses fontStyle.
                Return Layout.GetString("props/rows/fontstyle", "").Contains("bold")

            End Get

        End Property

        Friend ReadOnly Property BodyTextItalic As Boolean

            Get
                Return Layout.GetString("props/rows/fontstyle", "").Contains("italic")

            End Get

        End Property

        Friend ReadOnly Property BodyTextUnderline As Boolean

            Get
                Return Layout.GetString("props/rows/fontstyle", "").Contains("underline")

            End Get

        End Property

        Friend ReadOnly Property StripedBodyRowBackground As Boolean

            Get
                Return Layout.GetBoolean("props/rows/useStripes", False)

            End Get

        End Property

        Friend ReadOnly Property NonStripedBodyRowBackground As Color
            Get
                ' Three row background colors are stored: one for unstriped rows and two strip
                ' colors. Which set applies is chosen through StripedBodyRowBackground.
                Return QsAppConnector.ConvertToColor(Layout.GetString("props/rows/rowsBackgroundColor", ""))

            End Get

        End Property

        Friend ReadOnly Property StripedBodyOddRowBackground As Color
            Get
                Return QsAppConnector.ConvertToColor(Layout.GetString("props/rows/rowsStripBackground1Color", ""))
            End Get

        End Property

        Friend ReadOnly Property StripedBodyEvenRowBackground As Color

            Get
                Return QsAppConnector.ConvertToColor(Layout.GetString("props/rows/rowsStripBackground2Color", ""))

            End Get
        End Property

        Friend ReadOnly Property ShowHorizontalBodyBorders As Boolean
            Get
                Return Layout.GetBoolean("props/rows/showBorder", False)

            End Get

        End Property

        Friend ReadOnly Property HorizontalBodyBorderType As LineType

            Get
                ' Uses the same mapping as HeaderBorderStyle, applied to the rows borderStyle
                ' text.
                Select Case Layout.GetString("props/rows/borderStyle", "").ToLower
                    Case "solid"
                        Return LineType.SingleSolid


                    Case "dotted"
                        Return LineType.SingleDotted

                    Case "dashed"
                        Return LineType.SingleDashed

                    Case "double"
                        Return LineType.DoubleSolid

                    Case Else
                        Throw New Exception("The horizontal body border type '" & Layout.GetString("props/rows/borderStyle", "") & "' is not supported.")

                End Select

            End Get

        End Property

        Friend ReadOnly Property HorizontalBodyBorderWidth As Integer
            Get
                Return Layout.GetInt32("props/rows/borderSize", 0)

            End Get

        End Property

        Friend ReadOnly Property HorizontalBodyBorderColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Layout.GetString("props/rows/borderColor", ""))

            End Get

        End Property

        'Totals properties
        Friend Overrides ReadOnly Property TotalsLabel As String

            Get
                ' Overrides the base totals label with the text stored under props/totals.
                Return Layout.GetString("props/totals/totalsLabel", "")

            End Get

        End Property

        Friend Overrides ReadOnly Property TotalsPosition As QsTotalsPosition

            Get
                ' Only top and bottom are accepted, compared case-insensitively; any other text
                ' throws.
                Select Case Layout.GetString("props/totals/position", "").ToLower
                    Case "top"
                        Return QsTotalsPosition.Top

                    Case "bottom"
                        Return QsTotalsPosition.Bottom

                    Case Else
                        Throw New Exception("The totals position '" & Layout.GetString("props/totals/position", "") & "' is not supported.")

                End Select

            End Get

        End Property

        Friend ReadOnly Property TotalsTextColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Layout.GetString("props/totals/totalsFontColor", ""))

            End Get

        End Property

        Friend ReadOnly Property TotalsBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Layout.GetString("props/totals/totalsBackgroundColor", ""))

            End Get

        End Property

        Friend ReadOnly Property TotalsFontSize As Integer
            Get
                ' Uses the same three-quarter scaling and rounding as the header and body font
                ' sizes.
                Return (Layout.GetInt32("props/totals/fontsize", 0) * 0.75D)

            End Get

        End Property

        Friend ReadOnly Property UseTotalsRowAutoHeight As Boolean

            Get
                Return (Layout.GetBoolean("props/totals/useAutoHeight", False))

            End Get

        End Property

        Friend ReadOnly Property CustomTotalsRowHeight As Integer
            Get
                ' The totals row height is returned as stored, without scaling.
                Return Layout.GetInt32("props/totals/height", 0)
            End Get
        End Property

        Friend ReadOnly Property HasTotalsTopBorders As Boolean
            Get
                Return Layout.GetBoolean("props/totals/bordertop", False)
            End Get

        End Property

        Friend ReadOnly Property HasTotalsBottomBorders As Boolean
            Get
                Return Layout.GetBoolean("props/totals/borderbottom", False)
            End Get
        End Property

        Friend ReadOnly Property TotalsBorderWidth As Integer
            Get
                Return Layout.GetInt32("props/totals/borderSize", 0)

            End Get
        End Property

        Friend ReadOnly Property TotalsBorderColor As Color
            Get
                ' The totals border color sits one level deeper, under borderColorPicker/color,
                ' unlike the header and rows border colors.
                Return QsAppConnector.ConvertToColor(Layout.GetString("props/totals/borderColorPicker/color", ""))

            End Get
        End Property

        Friend ReadOnly Property TotalsBorderType As LineType
            Get
                ' Uses the same four-way LineType mapping as the header and rows border styles.
                Select Case Layout.GetString("props/totals/borderStyle", "").ToLower
                    Case "solid"
                        Return LineType.SingleSolid

                    Case "dotted"
                        Return LineType.SingleDotted


                    Case "dashed"
                        Return LineType.SingleDashed

                    Case "double"
                        Return LineType.DoubleSolid

                    Case Else
                        Throw New Exception("The totals border type '" & Layout.GetString("props/totals/borderStyle", "") & "' is not supported.")

                End Select

            End Get
        End Property

#End Region
        ''' <summary>
        ''' Overrides the base with a fixed value that does not depend on the layout.
        ''' </summary>
        Friend Overrides Function GetMaximumAttributeExpressionIndex() As Integer
            Return 1
        End Function

        Friend Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As JsonRpcRequest, pInstantiationResponse As JsonRpcResponse)
            ' Passes the app, handle and instantiation request and response unchanged to
            ' QsVisualization, whose inherited Layout is what every property here reads.
            MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
        End Sub
    End Class
End Namespace
