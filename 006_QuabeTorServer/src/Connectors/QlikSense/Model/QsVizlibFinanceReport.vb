' Reads a finance report visualization's layout JSON and turns its settings into typed values for
' rendering: the font, header size and colors, alignments, stripe and expanded-row colors, and
' body padding. The properties read the layout when called and use defaults for absent keys. Color
' strings go through QsAppConnector.ConvertToColor. Row styles come from the props/rowStyles
' array, each element wrapped in its own row style object. FromMeasure builds the measure subclass
' from a generic QsMeasure. Alignment, row-height and padding-mode values that are not in the
' recognised lists throw instead of falling back.
Imports System.Drawing
Imports System.Collections.ObjectModel
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Json.Rpc

Namespace Connectors.QlikSense.Model
    ''' <summary>
    ''' Visualization subclass whose properties are read from the inherited Layout JSON. No values
    ''' are cached, so each property call reads the layout again.
    ''' </summary>
    Friend Class QsVizlibFinanceReport
        Inherits QsVisualization

#Region "Properties"

        ''' <summary>
        ''' Strips quote characters and keeps only the first comma-separated family. For example, a
        ''' stack such as "Template","Gill Sans MT" yields Template. If the key is absent, the
        ''' result is QlikView Sans.
        ''' </summary>
        Friend ReadOnly Property FontName As String
            Get
                Return Me.Layout.GetString("props/fontFamily", "QlikView Sans").Replace("""", String.Empty).Split(","c)(0) '"Template,Gill Sans MT,Calibri...
            End Get
        End Property

        ''' <summary>
        ''' Scales the header font size by 0.75 and rounds with Convert.ToInt32, which rounds
        ''' decimals to the nearest even integer at midpoints. For example, 13 gives 9.75, which
        ''' rounds to 10, and 14 gives 10.5, which rounds to 10.
        ''' </summary>
        Friend ReadOnly Property TopHeaderTextSize As Integer
            Get
                Return Convert.ToInt32(Me.Layout.GetInt32("props/headersFontSize", 13) * 0.75D)
            End Get
        End Property
        ''' <summary>
        ''' Adds fixed allowances to the raw, unscaled header font size. A size of 13 gives 12 + 13
        ''' + 20 = 45; if the key is absent, the result is 32.
        ''' </summary>
        Friend ReadOnly Property TopHeaderRowHeight As Integer
            Get
                '12 = font size, 20 = icons!
                Return 12 + Me.Layout.GetInt32("props/headersFontSize", 0) + 20
            End Get
        End Property
        Friend ReadOnly Property DefaultTopHeaderTextColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/headerTextColor/color", ""))
            End Get
        End Property
        ''' <summary>
        ''' The useConditionalColoring flag decides whether the color string comes from the
        ''' expression field or from the static color field. Both paths go through the same color
        ''' conversion.
        ''' </summary>
        Friend ReadOnly Property DefaultTopHeaderBackgroundColor As Color
            Get
                If (Me.Layout.GetBoolean("props/headerColor/useConditionalColoring", False)) Then
                    Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/headerColor/expression", ""))
                Else
                    Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/headerColor/color", ""))
                End If
            End Get
        End Property
        ''' <summary>
        ''' Matching ignores case because of ToLower. The default is center when the key is absent.
        ''' Any other value throws, and the message quotes the value as it was stored.
        ''' </summary>
        Friend ReadOnly Property TopHeaderTextAlignment As QsTextAlignment
            Get
                Select Case Me.Layout.GetString("props/horizontalAlignment", "center").ToLower
                    Case "left"
                        Return QsTextAlignment.Left
                    Case "center"
                        Return QsTextAlignment.Centered
                    Case "right"
                        Return QsTextAlignment.Right
                    Case Else
                        Throw New Exception("The top header text alignment '" & Me.Layout.GetString("props/horizontalAlignment", "center") & "' is not supported.")
                End Select
            End Get
        End Property
        ''' <summary>
        ''' The layout stores vertical positions as start, center and end. These map onto the
        ''' horizontal enum: start becomes Left and end becomes Right. Callers must read Left and
        ''' Right here as top and bottom.
        ''' </summary>
        Friend ReadOnly Property TopHeaderVerticalTextAlignment As QsTextAlignment
            Get
                Select Case Me.Layout.GetString("props/verticalAlignment", "center").ToLower
                    Case "start"
                        Return QsTextAlignment.Left
                    Case "center"
                        Return QsTextAlignment.Centered
                    Case "end"
                        Return QsTextAlignment.Right
                    Case Else
                        Throw New Exception("The top header vertical alignment '" & Me.Layout.GetString("props/verticalAlignment", "center") & "' is not supported.")
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other keys in this class, this key is read at the layout root rather than
        ''' under props.
        ''' </summary>
        Friend ReadOnly Property HasStripedBackgroundColors As Boolean
            Get
                Return Me.Layout.GetBoolean("useStripesCellsBgColor", False)
            End Get
        End Property
        Friend ReadOnly Property StripedOddBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/backgroundColorStripesOdd/color", ""))
            End Get
        End Property
        Friend ReadOnly Property StripedEvenBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/backgroundColorStripesEven/color", ""))
            End Get
        End Property

        Friend ReadOnly Property ExpandedBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/expandedRowColor/color", ""))
            End Get
        End Property
        Friend ReadOnly Property ExpandedAlternativeBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/expandedAlternativeRowColor/color", ""))
            End Get
        End Property

        ''' <summary>
        ''' This flag switches expanded rows to the odd/even color pairs defined below, instead of
        ''' the plain expanded and alternative colors.
        ''' </summary>
        Friend ReadOnly Property HasStripedExpandedBackgroundColors As Boolean
            Get
                Return Me.Layout.GetBoolean("props/stripedRowStyles/useStripedRowStyles", False)
            End Get
        End Property
        Friend ReadOnly Property StripedOddExpandedBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/expandedRowColorOdd/color", ""))
            End Get
        End Property
        Friend ReadOnly Property StripedEvenExpandedBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/expandedRowColorEven/color", ""))
            End Get
        End Property
        Friend ReadOnly Property StripedOddExpandedAlternativeBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/expandedAlternativeRowColorOdd/color", ""))
            End Get
        End Property
        Friend ReadOnly Property StripedEvenExpandedAlternativeBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/expandedAlternativeRowColorEven/color", ""))
            End Get
        End Property

        ''' <summary>
        ''' Returns the raw string without validating it. An absent key yields the empty default, so
        ''' callers compare the text themselves.
        ''' </summary>
        Friend ReadOnly Property TopHeaderHideMode As String
            Get
                'Can be set to "auto" for only now ---> This is the scenario where headers are being hidden if all 
                'dimensions have title = empty which is sometimes set often to "|" ... so complicated!
                Return Me.Layout.GetString("props/hideHeaders", "")
            End Get
        End Property

        ''' <summary>
        ''' Uses the same 0.75 scaling and midpoint rounding as the header text size. For example,
        ''' 16 gives 12.
        ''' </summary>
        Friend ReadOnly Property BodyCellTextSize As Integer
            Get
                Return Convert.ToInt32(Me.Layout.GetInt32("props/fontSizeSlider", 13) * 0.75D)
            End Get
        End Property
        Friend ReadOnly Property DefaultBodyCellBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.Layout.GetString("props/backgroundColor/color", ""))
            End Get
        End Property
        ''' <summary>
        ''' Auto padding is on by default and returns zero. Only when it is switched off does the
        ''' custom padding mode decide the value.
        ''' </summary>
        Friend ReadOnly Property BodyCellVerticalPadding As Short
            Get
                If (Me.Layout.GetBoolean("props/autoPadding", True)) Then
                    Return 0S
                Else
                    ' The mode is matched case-insensitively. Any mode other than the two handled
                    ' ones throws.
                    Select Case Me.Layout.GetString("props/customPaddingMode", "").ToLower
                        Case "customizablepx"
                            ' The pixel value is stored as a string and parsed. Non-numeric text
                            ' throws a FormatException, and a number outside the Short range fails
                            ' in CShort. For example, "8" gives 8.
                            Return CShort(Convert.ToInt32(Me.Layout.GetString("props/customizablePx", "")))
                        Case "stable"
                            ' Maps the preset sizes xs, s, m and l to 0, 5, 10 and 15 pixels. Any
                            ' other size throws.
                            Select Case Me.Layout.GetString("props/rowHeight", "").ToLower
                                Case "xs" : Return 0S
                                Case "s" : Return 5S
                                Case "m" : Return 10S
                                Case "l" : Return 15S
                                Case Else
                                    Throw New Exception("The row height '" & Me.Layout.GetString("props/rowHeight", "") & "' is not supported.")
                            End Select
                        Case Else
                            Throw New Exception("The padding mode '" & Me.Layout.GetString("props/customPaddingMode", "") & "' is not supported.")
                    End Select
                End If
            End Get
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Passes the app, the object handle and the instantiation request/response pair unchanged
        ''' to QsVisualization, which owns the layout that these properties read.
        ''' </summary>
        Friend Sub New(
             ByVal pApp As QsApp,
             ByVal pHandle As Integer,
             ByVal pInstantiationRequest As JsonRpcRequest,
             ByVal pInstantiationResponse As JsonRpcResponse)
            MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
        End Sub

#End Region

        ''' <summary>
        ''' Builds a fresh list on every call. If props/rowStyles is absent, the empty JsonArray
        ''' default gives an empty result.
        ''' </summary>
        Friend Function GetRowStyles() As IEnumerable(Of QsVizlibFinanceReportRowStyle)
            Dim Returner As New List(Of QsVizlibFinanceReportRowStyle)
            ' The typed loop variable converts each array element to JsonObject, so the array is
            ' expected to hold objects only.
            For Each jRowStyle As JsonObject In Me.Layout.GetArray("props/rowStyles", New JsonArray())
                Returner.Add(New QsVizlibFinanceReportRowStyle(jRowStyle))
            Next jRowStyle
            ' Wrapping the list in a ReadOnlyCollection stops callers from adding or removing
            ' styles through the returned value.
            Return New ReadOnlyCollection(Of QsVizlibFinanceReportRowStyle)(Returner)
        End Function

    End Class

    ''' <summary>
    ''' Measure subclass that reads finance-report-specific options from the measure's own
    ''' JsonObject, not from the visualization layout.
    ''' </summary>
    Friend Class QsVizlibFinanceReportMeasure
        Inherits QsMeasure

#Region "Properties"

        ''' <summary>
        ''' If the flag is absent, the default is False, and negative values keep their normal text
        ''' color.
        ''' </summary>
        Friend ReadOnly Property ApplyRedTextColorForNegativeValues As Boolean
            Get
                Return Me.JsonObject.GetBoolean("redNegativeValues", False)
            End Get
        End Property
        Friend ReadOnly Property HeaderTextColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.JsonObject.GetString("titleTextColor", ""))
            End Get
        End Property
        Friend ReadOnly Property HeaderBackgroundColor As Color
            Get
                Stop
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
        ''' Creates the subclass from an existing generic measure. It reuses that measure's
        ''' JsonObject together with its definition index and ordered index, so both position values
        ''' carry over.
        ''' </summary>
        Friend Shared Function FromMeasure(ByVal pMeasure As QsMeasure) As QsVizlibFinanceReportMeasure
            Return New QsVizlibFinanceReportMeasure(
                   pMeasure.JsonObject,
                   pMeasure.DefinitionIndex,
                   pMeasure.OrderedIndex
               )
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Wraps one element of the props/rowStyles array. Each property reads a nested path from that
    ''' element on every call.
    ''' </summary>
    Friend Class QsVizlibFinanceReportRowStyle

#Region "Private members"

        ''' <summary>
        ''' Set only by the constructor. No member of this class changes it afterwards.
        ''' </summary>
        Private _JsonObject As JsonObject = Nothing

#End Region

#Region "Properties"

        Friend ReadOnly Property JsonObject As JsonObject
            Get
                Return Me._JsonObject
            End Get
        End Property
        Friend ReadOnly Property TextColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.JsonObject.GetString("textColor/color", ""))
            End Get
        End Property
        Friend ReadOnly Property BackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.JsonObject.GetString("bgColor/color", ""))
            End Get
        End Property
        Friend ReadOnly Property FontBold As Boolean
            Get
                Return Me.JsonObject.GetBoolean("fontStyle/bold", False)
            End Get
        End Property
        Friend ReadOnly Property FontItalic As Boolean
            Get
                Return Me.JsonObject.GetBoolean("fontStyle/italic", False)
            End Get
        End Property
        Friend ReadOnly Property FontUnderlined As Boolean
            Get
                Return Me.JsonObject.GetBoolean("fontStyle/underline", False)
            End Get
        End Property
        ''' <summary>
        ''' Returned as raw text without checking it against known values. An absent key gives the
        ''' empty default.
        ''' </summary>
        Friend ReadOnly Property BorderVariant As String
            Get
                Return Me.JsonObject.GetString("borderType", "")
            End Get
        End Property
        Friend ReadOnly Property BorderColor As Color
            Get
                Return QsAppConnector.ConvertToColor(Me.JsonObject.GetString("borderColor/color", ""))
            End Get
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Stores the given JSON element as is. All of the style properties are resolved from it
        ''' later, when they are read.
        ''' </summary>
        Friend Sub New(ByVal pJsonObject As JsonObject)
            Me._JsonObject = pJsonObject
        End Sub

#End Region

    End Class
End Namespace
