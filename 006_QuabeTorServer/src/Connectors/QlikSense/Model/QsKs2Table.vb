Imports System.Drawing
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model

    ''' <summary>
    ''' Base class for the kstable objects. Every property reads Me.Layout each time it is called,
    ''' and nothing is cached in this class. Where both an expression path and a constant path
    ''' exist, a non-empty expression wins.
    ''' </summary>
    Friend MustInherit Class QsKs2Table : Inherits QsVisualization

#Region "Construction"

        Friend Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As QuabeTor.Server.Json.Rpc.JsonRpcRequest, pInstantiationResponse As QuabeTor.Server.Json.Rpc.JsonRpcResponse)
            MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
        End Sub

#End Region 'Construction

#Region "Properties"
        ''' <summary>
        ''' Returns the Custom Title1 that has been set on the Kpi object
        ''' </summary>
        ''' <returns>A String</returns>
        Friend ReadOnly Property CustomTitle1 As String
            Get
                Return Me.Layout.GetString("titles/title1", "")
            End Get
        End Property

        ''' <summary>
        ''' Returns the Custom Title2 that has been set on the Kpi object
        ''' </summary>
        ''' <returns>A String</returns>
        Friend ReadOnly Property CustomTitle2 As String
            Get
                Return Me.Layout.GetString("titles/title2", "")
            End Get
        End Property

        ''' <summary>
        ''' Returns the Custom Title3 that has been set on the Kpi object
        ''' </summary>
        ''' <returns>A String</returns>
        Friend ReadOnly Property CustomTitle3 As String
            Get
                Return Me.Layout.GetString("titles/title3", "")
            End Get
        End Property

        ''' <summary>
        ''' Returns the Title used for the left column assigned to the Prior Year value
        ''' </summary>
        ''' <returns>A String</returns>
        Friend ReadOnly Property LeftTitle As String
            Get
                Return Me.Layout.GetString("titles/leftTitle", "")
            End Get
        End Property

        ''' <summary>
        ''' Returns the Title used for the right column assigned to the Main value
        ''' </summary>
        ''' <returns>A String</returns>
        Friend ReadOnly Property RightTitle As String
            Get
                Return Me.Layout.GetString("titles/rightTitle", "")
            End Get
        End Property

        ''' <summary>
        ''' Returns the Title HorizontalContentAlignment that applies to the Title of the Ks2Table object.
        ''' Possible values: Left, Centered, Right
        ''' </summary>
        ''' <returns>A HorizontalContentAlignment</returns>
        Friend ReadOnly Property TitleAlignment As HorizontalContentAlignment
            Get
                ' Alignment values are resolved in GetEffectiveAlignment, where unknown codes fall
                ' back to Left.
                Return Me.GetEffectiveAlignment("settings/titleAlign", "settings/titleAlignExpression")
            End Get
        End Property

        ''' <summary>
        ''' Returns the Number HorizontalContentAlignment that applies to the Numbers of the Ks2Table object.
        ''' Possible values: Left, Centered, Right
        ''' </summary>
        ''' <returns>A HorizontalContentAlignment</returns>
        Friend ReadOnly Property NumberAlignment As HorizontalContentAlignment
            Get
                Return Me.GetEffectiveAlignment("settings/numberAlign", "settings/numberAlignExpression")
            End Get
        End Property

        ''' <summary>
        ''' Returns the Description HorizontalContentAlignment that applies to the Measure Titles of the Ks2Table object.
        ''' Possible values: Left, Centered, Right
        ''' </summary>
        ''' <returns>A HorizontalContentAlignment</returns>
        Friend ReadOnly Property DescriptionAlignment As HorizontalContentAlignment
            Get
                Return Me.GetEffectiveAlignment("settings/descriptionAlign", "settings/descriptionAlignExpression")
            End Get
        End Property

        ''' <summary>
        ''' Returns the Maximum Number of Body Rows to display as set in the Ks2Table settings.
        ''' </summary>
        ''' <returns>An Int32</returns>
        Friend ReadOnly Property MaximumNumberOfBodyRows As Integer
            Get
                ' A missing or empty setting means there is no row limit, and it is returned as
                ' Integer.MaxValue.
                Dim vMaximumNumberOfRows As Integer

                'If there are no settings, set the default value to Integer.MaxValue
                Dim vMaximumNumberOfRowsString As String = Me.Layout.GetString("settings/settingsNumberOfRows", "")
                ' A non-empty value must be an integer string. Convert.ToInt32 throws
                ' FormatException for text such as "10.5" or "ten".
                If vMaximumNumberOfRowsString = String.Empty Then
                    vMaximumNumberOfRows = Integer.MaxValue
                Else
                    'If the value IS set in Qlik Sense Desktop then return the value as in Integer
                    vMaximumNumberOfRows = Convert.ToInt32(vMaximumNumberOfRowsString)
                End If

                Return vMaximumNumberOfRows
            End Get
        End Property

        ''' <summary>
        ''' Returns whether to show percentage columns for the data
        ''' </summary>
        ''' <returns>A Boolean</returns>
        Friend ReadOnly Property ShowPL As Boolean
            Get
                ' The expression takes precedence over the constant. The constant boolean is read
                ' only when the expression is empty.
                Dim vShowPLExpressionValue As Integer = Integer.MinValue

                'if the 'settings/showPL' is empty, check the 'settings/showPLExpression' value.
                Dim vShowPLExpressionString As String = Me.Layout.GetString("settings/showPLExpression", "")
                If vShowPLExpressionString Is Nothing OrElse vShowPLExpressionString = String.Empty Then
                    'Return the constantValue in the 'settings/showPL' path
                    Return Me.Layout.GetBoolean("settings/showPL", False)
                Else        'vShowPLExpressionString must be interpreted
                    ' Only an integer expression can switch this on. "1" and "-1" give True, "0"
                    ' gives False, and "true" or "1.0" fail to parse and give False.
                    If Not Integer.TryParse(vShowPLExpressionString, vShowPLExpressionValue) Then
                        Return False
                    Else
                        If vShowPLExpressionValue = 0 Then
                            Return False
                        Else
                            Return True
                        End If
                    End If
                End If

            End Get
        End Property

        ''' <summary>
        ''' Returns whether to show total rows for the data
        ''' </summary>
        ''' <returns>A Boolean</returns>
        Friend ReadOnly Property ShowTotalRows As Boolean
            Get
                ' Uses the same precedence and parsing as ShowPL. A non-empty expression that is
                ' not an integer gives False, even when the constant is True.
                Dim vShowTotalRowExpressionValue As Integer = Integer.MinValue

                'if the 'settings/showTotalRow' is empty, check the 'settings/showTotalRowExpression' value.
                Dim vShowTotalRowExpressionString As String = Me.Layout.GetString("settings/showTotalRowExpression", "")
                If vShowTotalRowExpressionString Is Nothing OrElse vShowTotalRowExpressionString = String.Empty Then
                    'Return the constantValue in the 'settings/showTotalRow' path
                    Return Me.Layout.GetBoolean("settings/showTotalRow", False)
                Else        'vShowTotalRowExpressionString must be interpreted
                    If Not Integer.TryParse(vShowTotalRowExpressionString, vShowTotalRowExpressionValue) Then
                        Return False
                    Else
                        If vShowTotalRowExpressionValue = 0 Then
                            Return False
                        Else
                            Return True
                        End If
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the Number Format to display
        ''' </summary>
        ''' <returns>A String</returns>
        Friend ReadOnly Property NumberFormat As String
            Get
                Return Me.Layout.GetString("numberFormatting/numberFormat", "")
            End Get
        End Property

        ''' <summary>
        ''' Returns the valid Number Format for Percentages to display
        ''' </summary>
        ''' <returns>A String</returns>
        Friend ReadOnly Property PercentageFormat As String
            Get
                ' Empty means "0.00%". Otherwise a missing '%' is appended, so "0.0" becomes
                ' "0.0%", while "#,##0%" and "0%.0" are returned unchanged.
                Dim vNumberFormat As String = Me.Layout.GetString("numberFormatting/numberFormatPercentage", "")

                If vNumberFormat = String.Empty Then
                    Return "0.00%"       'This is the default format used if none is specified
                Else
                    If Not vNumberFormat.Contains("%") Then
                        vNumberFormat = vNumberFormat + "%"
                    End If
                    Return vNumberFormat
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the name of the Font to be used by Titles
        ''' </summary>
        ''' <returns>A String</returns>
        Friend ReadOnly Property TitleFontName As String
            Get
                ' A non-empty expression overrides the constant. If neither is set, an empty font
                ' name is returned.
                Dim vFontFamily As String = Me.Layout.GetString("font/fontFamilyTitleExpression", "")

                If vFontFamily = String.Empty Then
                    Return Me.Layout.GetString("font/fontFamilyTitle", "")
                Else
                    Return vFontFamily
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the size of the Font to be used by Titles
        ''' </summary>
        ''' <returns>An Int32</returns>
        Friend ReadOnly Property TitleFontSize As Integer
            Get
                ' The stored size is scaled by 0.75 and rounded to even by Convert.ToInt32. For
                ' example, 16 gives 12, 10 gives 8 (from 7.5), and 14 gives 10 (from 10.5). A
                ' missing size gives 0.
                Return Convert.ToInt32(Me.Layout.GetInt32("font/fontTitleSize", 0) * 0.75D)
            End Get
        End Property

        ''' <summary>
        ''' Returns the Color of the Font to be used by the Titles.
        ''' </summary>
        ''' <returns>A Drawing.Color</returns>
        Friend ReadOnly Property TitleTextColor As Drawing.Color
            Get
                ' Both the expression result and the constant are passed through the same
                ' ConvertToColor call. An empty expression falls back to the constant.
                Dim vColorExpression As String = Me.Layout.GetString("font/fontColorTitleExpression", "")
                If vColorExpression = String.Empty Then
                    Return QsAppConnector.ConvertToColor(Me.Layout.GetString("font/fontColorTitle", ""))
                Else
                    Return QsAppConnector.ConvertToColor(vColorExpression)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the name of the Font used by the all body cells.
        ''' </summary>
        ''' <returns>A String</returns>
        Friend ReadOnly Property BodyFontName As String
            Get
                Dim vFontFamily As String = Me.Layout.GetString("font/fontFamilyExpression", "")
                If vFontFamily = String.Empty Then
                    Return Me.Layout.GetString("font/fontFamily", "")
                Else
                    Return vFontFamily
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the Size to be used by all elements in the Table including Titles
        ''' </summary>
        ''' <returns>An Int32</returns>
        Friend ReadOnly Property BodyFontSize As Integer
            Get
                ' Uses the same 0.75 scaling and round-to-even as TitleFontSize. For example, a
                ' stored 12 gives 9.
                Return Convert.ToInt32(Me.Layout.GetInt32("font/fontSize", 0) * 0.75D)
            End Get
        End Property

        ''' <summary>
        ''' Returns the Color to be used by all elements in the Table including Titles.
        ''' </summary>
        ''' <returns>A Drawing.Color</returns>
        Friend ReadOnly Property BodyTextColor As Drawing.Color
            Get
                Dim vColorExpression As String = Me.Layout.GetString("font/fontColorExpression", "")
                If vColorExpression = String.Empty Then
                    Return QsAppConnector.ConvertToColor(Me.Layout.GetString("font/fontColor", ""))
                Else
                    Return QsAppConnector.ConvertToColor(vColorExpression)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the Color to be used by the lower difference in Percent
        ''' </summary>
        ''' <returns>A Drawing.Color</returns>
        Friend ReadOnly Property LowerDifferenceColor As Drawing.Color
            Get
                'Get it from the Expression
                Dim vColor As QuabeTor.Server.Json.JsonNode = Nothing

                ' The expression colour overrides the 'colors' node when it is non-empty.
                Dim vExpressionString As String = Me.Layout.GetString("colors/differenceLowerColorExpression", "")
                If vExpressionString IsNot Nothing AndAlso vExpressionString <> String.Empty Then
                    Return QsAppConnector.ConvertToColor(vExpressionString)
                Else        'Circle back to  'settings/colors/differenceLowerColor'
                    ' The fallback node is either a plain colour string or an object holding it
                    ' under 'color'. Both shapes are handled below.
                    vColor = Me.Layout("colors")("differenceLowerColor")

                    'If 'vColor' is actually a JsonValue then it represents the color itself
                    If TypeOf vColor Is JsonValue Then
                        Return QsAppConnector.ConvertToColor(vColor.GetString())
                    Else        'vColor is a JsonObject and it has a Property called 'color' that holds its color value
                        ' The indexer is used here, whereas the percentage colours read 'color'
                        ' through GetString with an empty default. Keep that difference in mind
                        ' when changing either.
                        Return QsAppConnector.ConvertToColor(vColor.AsObject()("color").GetString)
                    End If
                End If

            End Get
        End Property

        ''' <summary>
        ''' Returns the Maximum Limit value for Lower Difference Percentages
        ''' </summary>
        ''' <returns>A Double value</returns>
        Friend ReadOnly Property LowerDifferenceLimit As Double
            Get
                ' Double.TryParse always overwrites this start value, so Double.MinValue is never
                ' returned.
                Dim vExpressionValue As Double = Double.MinValue

                'First try the Expression value
                If Double.TryParse(Me.Layout.GetString("settings/differenceLowerValueExpression", ""), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, vExpressionValue) Then
                    Return vExpressionValue
                Else
                    'Return the Constant value without any processing
                    Return Me.Layout.GetDouble("settings/differenceLowerValue", 0)
                End If

            End Get
        End Property

        ''' <summary>
        ''' Returns the Color to be used by the Upper Difference in Percent
        ''' </summary>
        ''' <returns>A Drawing.Color</returns>
        Friend ReadOnly Property UpperDifferenceColor As Drawing.Color
            Get
                'Get it from the Expression
                Dim vColor As QuabeTor.Server.Json.JsonNode = Nothing

                ' Same precedence and node shapes as LowerDifferenceColor.
                Dim vExpressionString As String = Me.Layout.GetString("colors/differenceUpperColorExpression", "")
                If vExpressionString IsNot Nothing AndAlso vExpressionString <> String.Empty Then
                    Return QsAppConnector.ConvertToColor(vExpressionString)
                Else        'Circle back to  'settings/colors/differenceUpperColor'
                    vColor = Me.Layout("colors")("differenceUpperColor")

                    'If 'vColor' is actually a JsonValue then it represents the color itself
                    If TypeOf vColor Is JsonValue Then
                        Return QsAppConnector.ConvertToColor(vColor.GetString())
                    Else        'vColor is a JsonObject and it has a Property called 'color' that holds its color value
                        Return QsAppConnector.ConvertToColor(vColor.AsObject()("color").GetString)
                    End If
                End If

            End Get
        End Property

        ''' <summary>
        ''' Returns the Maximum Limit value for Upper Difference Percentages
        ''' </summary>
        ''' <returns>A Double value</returns>
        Friend ReadOnly Property UpperDifferenceLimit As Double
            Get
                ' Same invariant parsing and fallback as LowerDifferenceLimit.
                Dim vExpressionValue As Double = Double.MinValue

                'First try the Expression value
                If Double.TryParse(Me.Layout.GetString("settings/differenceUpperValueExpression", ""), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, vExpressionValue) Then
                    Return vExpressionValue
                Else
                    'Return the Constant value without any processing
                    Return Me.Layout.GetDouble("settings/differenceUpperValue", 0)
                End If

            End Get
        End Property

        ''' <summary>
        ''' Returns the Color for the Lower Percentage threshold
        ''' </summary>
        ''' <returns>A Drawing.Color</returns>
        Friend ReadOnly Property LowerPercentageColor As Drawing.Color
            Get
                'Get it from the Expression
                Dim vColor As QuabeTor.Server.Json.JsonNode = Nothing

                Dim vExpressionString As String = Me.Layout.GetString("colors/percentageLowerColorExpression", "")
                If vExpressionString IsNot Nothing AndAlso vExpressionString <> String.Empty Then
                    Return QsAppConnector.ConvertToColor(vExpressionString)
                Else        'Circle back to  'settings/colors/percentageLowerColor'
                    vColor = Me.Layout("colors")("percentageLowerColor")

                    'If 'vColor' is actually a JsonValue then it represents the color itself
                    If TypeOf vColor Is JsonValue Then
                        Return QsAppConnector.ConvertToColor(vColor.GetString())
                    Else        'vColor is a JsonObject and it has a Property called 'color' that holds its color value
                        ' GetString with an empty default means a missing 'color' property hands
                        ' an empty string to ConvertToColor.
                        Return QsAppConnector.ConvertToColor(vColor.AsObject.GetString("color", ""))
                    End If
                End If

            End Get
        End Property

        ''' <summary>
        ''' Returns the Maximum Limit value for Lower Percentage
        ''' </summary>
        ''' <returns>A Double value</returns>
        Friend ReadOnly Property LowerPercentageLimit As Double
            Get
                ' Same invariant parsing and fallback as LowerDifferenceLimit. A missing constant
                ' gives 0.
                Dim vExpressionValue As Double = Double.MinValue

                'First try the Expression value
                If Double.TryParse(Me.Layout.GetString("settings/percentageLowerValueExpression", ""), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, vExpressionValue) Then
                    Return vExpressionValue
                Else
                    'Return the Constant value without any processing
                    Return Me.Layout.GetDouble("settings/percentageLowerValue", 0)
                End If

            End Get
        End Property

        ''' <summary>
        ''' Returns the Color for the Upper Percentage threshold
        ''' </summary>
        ''' <returns>A Drawing.Color</returns>
        Friend ReadOnly Property UpperPercentageColor As Drawing.Color
            Get
                'Get it from the Expression
                Dim vColor As QuabeTor.Server.Json.JsonNode = Nothing

                Dim vExpressionString As String = Me.Layout.GetString("colors/percentageUpperColorExpression", "")
                If vExpressionString IsNot Nothing AndAlso vExpressionString <> String.Empty Then
                    Return QsAppConnector.ConvertToColor(vExpressionString)
                Else        'Circle back to  'settings/colors/percentageUpperColor'
                    vColor = Me.Layout("colors")("percentageUpperColor")

                    'If 'vColor' is actually a JsonValue then it represents the color itself
                    If TypeOf vColor Is JsonValue Then
                        Return QsAppConnector.ConvertToColor(vColor.GetString())
                    Else        'vColor is a JsonObject and it has a Property called 'color' that holds its color value
                        Return QsAppConnector.ConvertToColor(vColor.AsObject.GetString("color", ""))
                    End If
                End If

            End Get
        End Property

        ''' <summary>
        ''' Returns the Maximum Limit value for the Upper Percentage
        ''' </summary>
        ''' <returns>A Double value</returns>
        Friend ReadOnly Property UpperPercentageLimit As Double
            Get
                ' Same invariant parsing and fallback as LowerDifferenceLimit.
                Dim vExpressionValue As Double = Double.MinValue

                'First try the Expression value
                If Double.TryParse(Me.Layout.GetString("settings/percentageUpperValueExpression", ""), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, vExpressionValue) Then
                    Return vExpressionValue
                Else
                    'Return the Constant value without any processing
                    Return Me.Layout.GetDouble("settings/percentageUpperValue", 0)
                End If

            End Get
        End Property

#End Region 'Properties

#Region "Methods"

        ''' <summary>
        ''' Returns the HorizontalContentAlignment by checking the ConstantValue and the Expression value
        ''' in the respective Json Paths
        ''' </summary>
        ''' <param name="pConstantValuePath">The Json path to query for the constant value</param>
        ''' <param name="pExpressionValuePath">The Json path to query for the expression value</param>
        ''' <returns>A HorizontalContentAlignment</returns>
        Private Function GetEffectiveAlignment(pConstantValuePath As String, pExpressionValuePath As String) As HorizontalContentAlignment
            ' Both branches always assign this start value before it is used.
            Dim vAlignAsByte As Byte = 0

            Dim vAlignAsExpressionString As String = Me.Layout.GetString(pExpressionValuePath, "")
            ' An empty expression string, not a missing one, is what selects the constant path.
            If vAlignAsExpressionString IsNot Nothing AndAlso vAlignAsExpressionString <> String.Empty Then
                'If the value IS set in Qlik Sense Desktop then return the value as in the Expression 
                'It only uses Left, Centered, Right = 1,2,3 
                If Not Byte.TryParse(vAlignAsExpressionString, vAlignAsByte) Then vAlignAsByte = 0
            Else
                'The Align is NOT defined as an Expression. So get the Aligner's constant value, which has a default value of 'Right'
                'It uses Left, Centered, Auto, Right = 1,2,0,3
                vAlignAsByte = Me.Layout.GetByte(pConstantValuePath, 3)
            End If

            ' Only 1, 2 and 3 are mapped. Any other code, including the constant's 0 for Auto,
            ' returns Left. A constant that is missing entirely defaults to 3 and gives Right.
            Select Case vAlignAsByte
                Case 1
                    Return HorizontalContentAlignment.Left
                Case 2
                    Return HorizontalContentAlignment.Centered
                Case 3
                    Return HorizontalContentAlignment.Right
                Case Else
                    Return HorizontalContentAlignment.Left
            End Select
        End Function

#End Region 'Methods

    End Class

    ''' <summary>
    ''' Adds nothing but its type string. All settings come from QsKs2Table.
    ''' </summary>
    Friend Class QsKs2Table01 : Inherits QsKs2Table

#Region "Member declarations"
        ''' <summary>
        ''' Shared across all instances of this class.
        ''' </summary>
        Private Shared _TypeSpecifier As String = "kstable01"
#End Region 'Member declarations

#Region "Properties"
        Friend Shared ReadOnly Property TypeSpecifier As String
            Get
                Return _TypeSpecifier
            End Get
        End Property
#End Region 'Properties

#Region "Construction"
        Friend Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As QuabeTor.Server.Json.Rpc.JsonRpcRequest, pInstantiationResponse As QuabeTor.Server.Json.Rpc.JsonRpcResponse)
            MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
        End Sub
#End Region 'Construction

    End Class

    ''' <summary>
    ''' Identical to QsKs2Table01 apart from the type string.
    ''' </summary>
    Friend Class QsKs2Table03 : Inherits QsKs2Table

#Region "Member declarations"
        Private Shared _TypeSpecifier As String = "kstable03"
#End Region 'Member declarations

#Region "Properties"
        Friend Shared ReadOnly Property TypeSpecifier As String
            Get
                Return _TypeSpecifier
            End Get
        End Property
#End Region 'Properties

#Region "Construction"
        Friend Sub New(pApp As QsApp, pHandle As Integer, pInstantiationRequest As QuabeTor.Server.Json.Rpc.JsonRpcRequest, pInstantiationResponse As QuabeTor.Server.Json.Rpc.JsonRpcResponse)
            MyBase.New(pApp, pHandle, pInstantiationRequest, pInstantiationResponse)
        End Sub
#End Region 'Construction

    End Class

End Namespace
