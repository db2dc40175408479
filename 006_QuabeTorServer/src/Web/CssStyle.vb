' Holds a set of optional, typed CSS longhand properties, where Nothing in a slot means the style
' does not specify that property. FromCssCode parses an inline declaration string with
' AngleSharp's CssParser and turns each recognised property into a typed object through that
' type's factory method, leaving unrecognised names and values unset. ToCssCode writes nine of the
' slots back out as CSS text, in a fixed order. PatchEmptyProperties fills the unset slots from a
' second CssStyle by reflection, pairing the two objects' properties by their position in the
' arrays that GetCssStylePropertyInfos returns.
Namespace Web

    Friend Class CssStyle

        ''' <summary>
        ''' Every slot starts as Nothing, so a fresh instance declares nothing: ToCssCode returns an
        ''' empty string and PatchEmptyProperties treats every slot as open to patching.
        ''' </summary>
        Public Sub New()
            Me.BackgroundColorProperty = Nothing
            Me.BorderTopColorProperty = Nothing
            Me.BorderTopStyleProperty = Nothing
            Me.BorderTopWidthProperty = Nothing
            Me.BorderBottomColorProperty = Nothing
            Me.BorderBottomStyleProperty = Nothing
            Me.BorderBottomWidthProperty = Nothing
            Me.BorderLeftColorProperty = Nothing
            Me.BorderLeftStyleProperty = Nothing
            Me.BorderLeftWidthProperty = Nothing
            Me.BorderRightColorProperty = Nothing
            Me.BorderRightStyleProperty = Nothing
            Me.BorderRightWidthProperty = Nothing
            Me.ColorProperty = Nothing
            Me.DisplayProperty = Nothing
            Me.FlexBasisProperty = Nothing
            Me.FlexDirectionProperty = Nothing
            Me.FlexGrowProperty = Nothing
            Me.FlexShrinkProperty = Nothing
            Me.FontFamilyProperty = Nothing
            Me.FontSizeProperty = Nothing
            Me.FontWeightProperty = Nothing
            Me.HeightProperty = Nothing
            Me.MinWidthProperty = Nothing
            Me.PaddingTopProperty = Nothing
            Me.PaddingBottomProperty = Nothing
            Me.PaddingLeftProperty = Nothing
            Me.PaddingRightProperty = Nothing
            Me.TextAlignProperty = Nothing
            Me.VerticalAlignProperty = Nothing
            Me.WidthProperty = Nothing
        End Sub

        ''' <summary>
        ''' Reflection finds these slots because they are Friend and their types are assignable to
        ''' CssStyleProperty, so a new slot declared the same way takes part in PatchEmptyProperties
        ''' with no further code, but it appears in FromCssCode and ToCssCode only if a branch is
        ''' added there.
        ''' </summary>
        Friend Property BackgroundColorProperty As CssStyleBackgroundColorProperty
        Friend Property BorderTopColorProperty As CssStyleBorderTopColorProperty
        Friend Property BorderTopStyleProperty As CssStyleBorderTopStyleProperty
        Friend Property BorderTopWidthProperty As CssStyleBorderTopWidthProperty
        Friend Property BorderBottomColorProperty As CssStyleBorderBottomColorProperty
        Friend Property BorderBottomStyleProperty As CssStyleBorderBottomStyleProperty
        Friend Property BorderBottomWidthProperty As CssStyleBorderBottomWidthProperty
        Friend Property BorderLeftColorProperty As CssStyleBorderLeftColorProperty
        Friend Property BorderLeftStyleProperty As CssStyleBorderLeftStyleProperty
        Friend Property BorderLeftWidthProperty As CssStyleBorderLeftWidthProperty
        Friend Property BorderRightColorProperty As CssStyleBorderRightColorProperty
        Friend Property BorderRightStyleProperty As CssStyleBorderRightStyleProperty
        Friend Property BorderRightWidthProperty As CssStyleBorderRightWidthProperty
        Friend Property ColorProperty As CssStyleColorProperty
        Friend Property DisplayProperty As CssStyleDisplayProperty
        Friend Property FlexBasisProperty As CssStyleFlexBasisProperty
        Friend Property FlexDirectionProperty As CssStyleFlexDirectionProperty
        Friend Property FlexGrowProperty As CssStyleFlexGrowProperty
        Friend Property FlexShrinkProperty As CssStyleFlexShrinkProperty
        Friend Property FontFamilyProperty As CssStyleFontFamilyProperty
        Friend Property FontSizeProperty As CssStyleFontSizeProperty
        Friend Property FontWeightProperty As CssStyleFontWeightProperty
        Friend Property HeightProperty As CssStyleHeightProperty
        Friend Property MinWidthProperty As CssStyleMinWidthProperty
        Friend Property PaddingTopProperty As CssStylePaddingTopProperty
        Friend Property PaddingBottomProperty As CssStylePaddingBottomProperty
        Friend Property PaddingLeftProperty As CssStylePaddingLeftProperty
        Friend Property PaddingRightProperty As CssStylePaddingRightProperty
        Friend Property TextAlignProperty As CssStyleTextAlignProperty
        Friend Property VerticalAlignProperty As CssStyleVerticalAlignProperty
        Friend Property WidthProperty As CssStyleWidthProperty

        ''' <summary>
        ''' Builds a new style from declaration text such as "color: red; width: 50%". Each
        ''' recognised name sets one slot, and the slot stays Nothing when the name or keyword is
        ''' not handled. If the loop met the same name twice, the later assignment would replace the
        ''' earlier one.
        ''' </summary>
        Friend Shared Function FromCssCode(pCode As String) As CssStyle

            Dim style = New CssStyle

            ' Used only as the output of Integer.TryParse in the font-weight branch.
            Dim number As Integer = Nothing

            'In read mode, parser does not support classes and multiple CSS
            Dim decl As AngleSharp.Css.Dom.ICssStyleDeclaration = Nothing

            decl = New AngleSharp.Css.Parser.CssParser().ParseDeclaration(pCode)

            For Each prop As AngleSharp.Css.Dom.ICssProperty In decl

                ' The property name is lowercased before matching, so "Width" and "width" reach
                ' the same branch. The nested keyword checks compare the parser's text exactly as
                ' it is given.
                Select Case prop.Name.ToLower
                    Case "background-color"
                        ' Every colour property is handled the same way: the raw parsed value goes
                        ' through CssSupporter.ConvertCssValueToColor, and the result goes to the
                        ' slot type's FromColor.
                        style.BackgroundColorProperty = _
                            CssStyleBackgroundColorProperty.FromColor(CssSupporter.ConvertCssValueToColor(prop.RawValue))
                    Case "border-top-color"
                        style.BorderTopColorProperty = _
                            CssStyleBorderTopColorProperty.FromColor(CssSupporter.ConvertCssValueToColor(prop.RawValue))
                    Case "border-top-style"
                        ' Border styles, font family and both alignments pass the serialized
                        ' string in prop.Value, and the slot type's factory maps it to its own
                        ' form.
                        style.BorderTopStyleProperty = _
                            CssStyleBorderTopStyleProperty.FromBorderTopStyle(prop.Value)
                    Case "border-top-width"
                        style.BorderTopWidthProperty = _
                            CssStyleBorderTopWidthProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Undefined)))
                    Case "border-bottom-color"
                        style.BorderBottomColorProperty = _
                            CssStyleBorderBottomColorProperty.FromColor(CssSupporter.ConvertCssValueToColor(prop.RawValue))
                    Case "border-bottom-style"
                        style.BorderBottomStyleProperty = _
                            CssStyleBorderBottomStyleProperty.FromBorderBottomStyle(prop.Value)
                    Case "border-bottom-width"
                        style.BorderBottomWidthProperty = _
                            CssStyleBorderBottomWidthProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Undefined)))
                    Case "border-left-color"
                        style.BorderLeftColorProperty = _
                            CssStyleBorderLeftColorProperty.FromColor(CssSupporter.ConvertCssValueToColor(prop.RawValue))
                    Case "border-left-style"
                        style.BorderLeftStyleProperty = _
                            CssStyleBorderLeftStyleProperty.FromBorderLeftStyle(prop.Value)
                    Case "border-left-width"
                        style.BorderLeftWidthProperty = _
                            CssStyleBorderLeftWidthProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Undefined)))
                    Case "border-right-color"
                        style.BorderRightColorProperty = _
                            CssStyleBorderRightColorProperty.FromColor(CssSupporter.ConvertCssValueToColor(prop.RawValue))
                    Case "border-right-style"
                        style.BorderRightStyleProperty = _
                            CssStyleBorderRightStyleProperty.FromBorderRightStyle(prop.Value)
                    Case "border-right-width"
                        style.BorderRightWidthProperty = _
                            CssStyleBorderRightWidthProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Undefined)))
                    Case "color"
                        style.ColorProperty = _
                            CssStyleColorProperty.FromColor(CssSupporter.ConvertCssValueToColor(prop.RawValue))
                    Case "display"
                        ' Only these four keywords are mapped; any other value, such as "block",
                        ' leaves DisplayProperty as Nothing.
                        Select Case prop.RawValue.CssText
                            Case "none"
                                style.DisplayProperty = _
                                    CssStyleDisplayProperty.FromNone()
                            Case "inline"
                                style.DisplayProperty = _
                                    CssStyleDisplayProperty.FromInline()
                            Case "inline-block"
                                style.DisplayProperty = _
                                    CssStyleDisplayProperty.FromInlineBlock()
                            Case "flex"
                                style.DisplayProperty = _
                                    CssStyleDisplayProperty.FromFlex()
                        End Select
                    Case "flex-basis"
                        ' The value is late-bound through CObj so that IsRelative and Value can be
                        ' read from whatever concrete value type the parser returned. A member
                        ' missing at run time fails only here, not at compile time. The auto
                        ' keyword has no such members and is handled first, as for height.
                        If prop.RawValue.CssText = "auto" Then
                            style.FlexBasisProperty = _
                                CssStyleFlexBasisProperty.FromAuto()
                        Else
                            With CObj(prop.RawValue)
                                If .IsRelative Then
                                    style.FlexBasisProperty = _
                                        CssStyleFlexBasisProperty.FromPercentage(.Value)
                                Else
                                    ' Non-relative flex-basis lengths are resolved with
                                    ' RenderMode.Undefined, whereas width and height pass an axis.
                                    style.FlexBasisProperty = _
                                        CssStyleFlexBasisProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Undefined)))
                                End If
                            End With
                        End If
                    Case "flex-direction"
                        ' Only "row" and "column" are mapped; any other value leaves
                        ' FlexDirectionProperty unset.
                        Select Case prop.RawValue.CssText
                            Case "row"
                                style.FlexDirectionProperty = _
                                    CssStyleFlexDirectionProperty.FromRow()
                            Case "column"
                                style.FlexDirectionProperty = _
                                    CssStyleFlexDirectionProperty.FromColumn()
                        End Select
                    Case "flex-grow"
                        ' Flex factors reach the slot as whole numbers through AsInt32.
                        style.FlexGrowProperty = _
                            CssStyleFlexGrowProperty.FromValue(prop.RawValue.AsInt32())
                    Case "flex-shrink"
                        style.FlexShrinkProperty = _
                            CssStyleFlexShrinkProperty.FromValue(prop.RawValue.AsInt32())
                    Case "font-family"
                        style.FontFamilyProperty = _
                            CssStyleFontFamilyProperty.FromFontFamilyName(prop.Value)
                    Case "font-size"
                        ' The pixel length is cut to an Integer with CInt before conversion to
                        ' points, so 12.5px becomes 12 and 13.5px becomes 14 before
                        ' ConvertPixelsToPoints sees it.
                        style.FontSizeProperty = _
                            CssStyleFontSizeProperty.FromPoints(CssSupporter.ConvertPixelsToPoints(CInt(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Undefined))))
                    Case "font-weight"
                        ' Unlike display, an unrecognised font-weight still sets the slot. A
                        ' number such as "700" becomes FromValue(700), and anything that does not
                        ' parse, such as "bolder", falls back to Normal.
                        Select Case prop.Value
                            Case "normal"
                                style.FontWeightProperty = _
                                    CssStyleFontWeightProperty.FromNormal()
                            Case "bold"
                                style.FontWeightProperty = _
                                    CssStyleFontWeightProperty.FromBold()
                            Case Else
                                If Integer.TryParse(prop.Value, number) Then
                                    style.FontWeightProperty = _
                                        CssStyleFontWeightProperty.FromValue(number)
                                Else
                                    style.FontWeightProperty = _
                                        CssStyleFontWeightProperty.FromNormal()
                                End If

                        End Select
                    Case "height"
                        ' Height resolves pixel lengths on the vertical axis, matching top and
                        ' bottom padding. Width, min-width and left and right padding use the
                        ' horizontal axis.
                        If prop.RawValue.CssText = "auto" Then
                            style.HeightProperty = _
                                CssStyleHeightProperty.FromAuto()
                        Else
                            With CObj(prop.RawValue)
                                If .IsRelative Then
                                    style.HeightProperty = _
                                        CssStyleHeightProperty.FromPercentage(.Value)
                                Else
                                    style.HeightProperty = _
                                        CssStyleHeightProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Vertical)))
                                End If
                            End With
                        End If
                    Case "min-width"
                        ' Min-width has no separate auto branch. A relative value keeps its parsed
                        ' number through FromPercentage, and any other length is resolved to whole
                        ' pixels on the horizontal axis.
                        With CObj(prop.RawValue)
                            If .IsRelative Then
                                style.MinWidthProperty = _
                                    CssStyleMinWidthProperty.FromPercentage(.Value)
                            Else
                                style.MinWidthProperty = _
                                    CssStyleMinWidthProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Horizontal)))
                            End If
                        End With
                    ' Padding accepts only the pixel form. Each side's length is resolved on its
                    ' own axis and rounded by Convert.ToInt32, in the same way as the border
                    ' widths.
                    Case "padding-top"
                        style.PaddingTopProperty = _
                            CssStylePaddingTopProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Vertical)))
                    Case "padding-bottom"
                        style.PaddingBottomProperty = _
                            CssStylePaddingBottomProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Vertical)))
                    Case "padding-left"
                        style.PaddingLeftProperty = _
                            CssStylePaddingLeftProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Horizontal)))
                    Case "padding-right"
                        style.PaddingRightProperty = _
                            CssStylePaddingRightProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Horizontal)))
                    Case "text-align"
                        style.TextAlignProperty = _
                            CssStyleTextAlignProperty.FromTextAlign(prop.Value)
                    Case "vertical-align"
                        style.VerticalAlignProperty = _
                            CssStyleVerticalAlignProperty.FromVerticalAlign(prop.Value)
                    Case "width"
                        If prop.RawValue.CssText = "auto" Then
                            style.WidthProperty = _
                                CssStyleWidthProperty.FromAuto()
                        Else
                            With CObj(prop.RawValue)
                                If .IsRelative Then
                                    style.WidthProperty = _
                                        CssStyleWidthProperty.FromPercentage(.Value)
                                Else
                                    style.WidthProperty = _
                                        CssStyleWidthProperty.FromPixels(Convert.ToInt32(prop.RawValue.AsPx(Nothing, AngleSharp.Css.RenderMode.Horizontal)))
                                End If
                            End With
                        End If
                End Select
            Next

            ' The result is never Nothing, even when no declaration matched, so callers can always
            ' call ToCssCode or PatchEmptyProperties on it.
            Return style

        End Function

        ''' <summary>
        ''' Appends the declaration text of each set slot in a fixed order: background, font,
        ''' height, padding, then width. No separator is inserted here, so any delimiter between
        ''' declarations comes from ToCssDeclaration itself. Borders, color, display, flex,
        ''' font-weight, min-width and the alignments are never written, even when set, so a parse
        ''' followed by ToCssCode does not round-trip those properties.
        ''' </summary>
        Friend Function ToCssCode() As String

            Dim css As New System.Text.StringBuilder

            If Not Me.BackgroundColorProperty Is Nothing Then _
                css.Append(Me.BackgroundColorProperty.ToCssDeclaration())

            If Not Me.FontFamilyProperty Is Nothing Then _
                css.Append(Me.FontFamilyProperty.ToCssDeclaration())
            If Not Me.FontSizeProperty Is Nothing Then _
                css.Append(Me.FontSizeProperty.ToCssDeclaration())

            If Not Me.HeightProperty Is Nothing Then _
                css.Append(Me.HeightProperty.ToCssDeclaration())

            If Not Me.PaddingTopProperty Is Nothing Then _
                css.Append(Me.PaddingTopProperty.ToCssDeclaration())
            If Not Me.PaddingBottomProperty Is Nothing Then _
                css.Append(Me.PaddingBottomProperty.ToCssDeclaration())
            If Not Me.PaddingLeftProperty Is Nothing Then _
                css.Append(Me.PaddingLeftProperty.ToCssDeclaration())
            If Not Me.PaddingRightProperty Is Nothing Then _
                css.Append(Me.PaddingRightProperty.ToCssDeclaration())

            If Not Me.WidthProperty Is Nothing Then _
                css.Append(Me.WidthProperty.ToCssDeclaration())

            Return css.ToString()

        End Function

        ''' <summary>
        ''' Instance Or NonPublic matches the Friend properties of this class; a property made
        ''' Public would no longer be found. The filter keeps only properties whose type can be
        ''' assigned to CssStyleProperty.
        ''' </summary>
        Private Function GetCssStylePropertyInfos() As System.Reflection.PropertyInfo()

            Dim pInfos As New List(Of System.Reflection.PropertyInfo)

            ' PatchEmptyProperties pairs two of these arrays by index, so it relies on
            ' GetProperties listing the same type's properties in the same order on every call.
            For Each pInfo As System.Reflection.PropertyInfo In Me.GetType.GetProperties(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
                If GetType(CssStyleProperty).IsAssignableFrom(pInfo.PropertyType) Then
                    pInfos.Add(pInfo)
                End If
            Next

            Return pInfos.ToArray

        End Function

        ''' <summary>
        ''' Fills each slot that is Nothing here with the value of the matching slot in pPatchStyle,
        ''' and keeps slots that are already set. For example, if this style has width 100px and no
        ''' height, and the patch has width 50% and height 20px, the result keeps width 100px and
        ''' gains height 20px. A patch slot that is itself Nothing leaves the slot unset.
        ''' </summary>
        Friend Sub PatchEmptyProperties(pPatchStyle As CssStyle)

            ' pPatchStyle contains relevant default settings
            Dim myInfos As System.Reflection.PropertyInfo() = Nothing
            Dim patchInfos As System.Reflection.PropertyInfo() = Nothing

            myInfos = Me.GetCssStylePropertyInfos()
            patchInfos = pPatchStyle.GetCssStylePropertyInfos()

            ' Index i refers to the same property in both arrays only because both arrays come
            ' from GetCssStylePropertyInfos on the same class in the same order.
            For i As Integer = 0 To myInfos.Count - 1
                ' The check is made per slot, so a slot that is already set is never overwritten,
                ' whatever the patch holds.
                If myInfos(i).GetValue(Me) Is Nothing Then
                    myInfos(i).SetValue(Me, patchInfos(i).GetValue(pPatchStyle))
                End If
            Next

        End Sub

    End Class

End Namespace
