' Exposes the formatting settings of one measure in a Vizlib pivot table, read from the measure's
' JSON definition on every access. It fills in the color contract of
' QsVizlibPivotTableValueProvider and adds alignment, font style and border flags. Nothing is
' cached, so each getter reflects the JSON as it currently stands. FromMeasure turns an existing
' QsMeasure into this wrapper by handing over its JSON object and both indices.
Imports System.Drawing

Namespace Connectors.QlikSense.Model
    Friend Class QsVizlibPivotTableMeasure : Inherits QsVizlibPivotTableValueProvider

#Region "Properties"
        ''' <summary>
        ''' A true useMeasuresFontColor means the shared measures color applies, so the flag is
        ''' negated; with False passed as the default, a custom color becomes the fallback.
        ''' </summary>
        Friend Overrides ReadOnly Property UseCustomTextColor As Boolean
            Get
                Return Not JsonObject.GetBoolean("useMeasuresFontColor", False)

            End Get
        End Property

        ''' <summary>
        ''' The header and totals flags return their inherit keys as read, without the negation used
        ''' by UseCustomTextColor and UseCustomBackgroundColor.
        ''' </summary>
        Friend Overrides ReadOnly Property UseCustomTextColorForHeader As Boolean

            Get
                'If the Value is False, than use measures font color for header is disabled
                Return JsonObject.GetBoolean("measureFontColorInherit", False)

            End Get

        End Property

        Friend Overrides ReadOnly Property UseCustomTextColorForTotals As Boolean
            Get
                'If the Value is False, than use measures font color for totals is disabled
                Return JsonObject.GetBoolean("measureFontColorTotalsInherit", False)

            End Get

        End Property

        Friend Overrides ReadOnly Property CustomTextColor As Color
            Get
                ' Only converts the stored fontColor text through QsAppConnector.ConvertToColor;
                ' whether the color applies is decided by the Use... flags, not here.
                Return QsAppConnector.ConvertToColor(JsonObject.GetString("fontColor", ""))

            End Get

        End Property

        Friend Overrides ReadOnly Property UseCustomBackgroundColor As Boolean
            Get
                ' Same negation as UseCustomTextColor: a true useMeasuresBgColor means the shared
                ' background color is used instead of the custom one.
                Return Not JsonObject.GetBoolean("useMeasuresBgColor", False)

            End Get

        End Property

        Friend Overrides ReadOnly Property UseCustomBackgroundColorForHeader As Boolean

            Get
                Return JsonObject.GetBoolean("measureBgColorInherit", False)

            End Get
        End Property

        Friend Overrides ReadOnly Property CustomBackgroundColor As Color
            Get
                Return QsAppConnector.ConvertToColor(JsonObject.GetString("backgroundColor", ""))
            End Get

        End Property

        Friend ReadOnly Property UseCustomTextAlignment As Boolean

            Get
                Return Not JsonObject.GetBoolean("useMeasuresFontAlignment", False)

            End Get

        End Property

        Friend ReadOnly Property CustomTextAlignment As QsTextAlignment

            Get
                ' Matching is case-insensitive through ToLower, and any text other than left,
                ' center or right throws an exception that names the value.
                Select Case JsonObject.GetString("measureFontAlignment", "").ToLower
                    Case "left"
                        Return QsTextAlignment.Left

                    Case "center"
                        Return QsTextAlignment.Centered

                    Case "right"
                        Return QsTextAlignment.Right

                    Case Else
                        Throw New Exception("The custom text alignment '" & JsonObject.GetString("measureFontAlignment", "") & "' is not supported.")

                End Select

            End Get

        End Property

        'Custom font styles (int32 value, first rank:Bold, second rank:italic, third rank: underlined)
        Friend ReadOnly Property UseCustomFontStyles As Boolean

            Get
                Return Not JsonObject.GetBoolean("measureFontStyleInherit", False)

            End Get
        End Property

        ''' <summary>
        ''' The style number is read as decimal digit flags, and 100 or more means bold: 111 and 101
        ''' give True, 11 gives False. Non-numeric text gives False instead of an error.
        ''' </summary>
        Friend ReadOnly Property CustomFontBold As Boolean

            Get
                If Not IsNumeric(JsonObject.GetString("measureFontStyle", "0")) Then
                    Return False


                Else
                    If Convert.ToInt32(JsonObject.GetString("measureFontStyle", "0")) >= 100 Then
                        Return True

                    Else
                        Return False

                    End If

                End If

            End Get

        End Property

        ''' <summary>
        ''' Removes the bold hundred first and then tests the tens digit: 111 becomes 11 and gives
        ''' True, 101 becomes 1 and gives False, 10 gives True.
        ''' </summary>
        Friend ReadOnly Property CustomFontItalic As Boolean

            Get
                Dim lFontStyle As Integer = Integer.MinValue

                If Not IsNumeric(JsonObject.GetString("measureFontStyle", "0")) Then
                    Return False

                Else
                    lFontStyle = Convert.ToInt32(JsonObject.GetString("measureFontStyle", "0"))

                    If lFontStyle >= 100 Then lFontStyle -= 100

                    If lFontStyle >= 10 Then
                        Return True

                    Else
                        Return False

                    End If

                End If

            End Get

        End Property

        ''' <summary>
        ''' Removes the hundred and then the ten, and tests what remains: 111 goes to 11 and then 1,
        ''' giving True; 110 goes to 10 and then 0, giving False; 1 gives True.
        ''' </summary>
        Friend ReadOnly Property CustomFontUnderlined As Boolean
            Get
                Dim lFontStyle As Integer = Integer.MinValue

                If Not IsNumeric(JsonObject.GetString("measureFontStyle", "0")) Then
                    Return False

                Else
                    lFontStyle = Convert.ToInt32(JsonObject.GetString("measureFontStyle", "0"))

                    If lFontStyle >= 100 Then lFontStyle -= 100

                    If lFontStyle >= 10 Then lFontStyle = lFontStyle - 10

                    If lFontStyle >= 1 Then
                        Return True
                    Else
                        Return False
                    End If

                End If

            End Get

        End Property

        'Border
        Friend ReadOnly Property UseCustomBorders As Boolean

            Get
                Return JsonObject.GetBoolean("useCustomMeasuresBorder", False)
            End Get

        End Property

#End Region

        Friend Sub New(pJsonObject As Json.JsonObject, pDefinitionIndex As Integer, pOrderedIndex As Integer)
            MyBase.New(pJsonObject, pDefinitionIndex, pOrderedIndex)
        End Sub

        ''' <summary>
        ''' Builds a new wrapper from the measure's JSON object, definition index and ordered index,
        ''' so the same definition can be read through the pivot table properties above.
        ''' </summary>
        Friend Shared Function FromMeasure(pMeasure As QsMeasure) As QsVizlibPivotTableMeasure
            Return New QsVizlibPivotTableMeasure(pMeasure.JsonObject, pMeasure.DefinitionIndex, pMeasure.OrderedIndex)

        End Function

    End Class
End Namespace
