' Lets the designer edit one style property through a small panel that has an icon, a title, a
' mode selector and one editor per kind of value. A caller sets ValueType first, then calls
' Initialize, which fills the mode list and the shared drop-down for that type, and then reads or
' writes Value. The Value getter builds a property structure of the concrete type chosen by
' CreatePropertyInstance and fills it from whichever editor belongs to the current mode. The
' setter reverses this by casting to that same concrete type. UpdateUi runs whenever the mode
' selection changes and shows only the editor that belongs to the chosen mode and value type.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
''' <summary>
''' Hosts an image box, a title label, a mode drop-down and four value editors: an expression field,
''' a colour field, a shared drop-down and a number field. All of them are positioned by
''' PerformLayouting.
''' </summary>
Friend Class StylePropertyEditor
    ''' <summary>
    ''' Chooses both the editor used for a constant and the concrete StylePropertyStructure subtype
    ''' that is produced. Several kinds (fonts, alignments, line types, patterns, yes/no, format
    ''' strings) share the one DropDownFld and differ only in the items Initialize puts into it.
    ''' </summary>
    Friend Enum StylePropertyValueType As Byte
        FontName
        Number
        YesNo
        Color
        FormatString
        HorizontalAlignment
        VerticalAlignment
        LineType
        TexturePattern
    End Enum

    ''' <summary>
    ''' Starts as FontName, so an editor whose ValueType is never set behaves as a font picker.
    ''' </summary>
    Private m_ValueType As StylePropertyValueType = StylePropertyValueType.FontName

    ''' <summary>
    ''' The getter never returns the instance passed to the setter. It builds a fresh structure from
    ''' the current state of the controls each time it is read.
    ''' </summary>
    Friend Property Value As StylePropertyStructure
        Get
            ' The concrete subtype comes from ValueType. For example, Number yields an
            ' Int16StylePropertyStructure, which receives NumberFld.Value in the Constant branch
            ' below.
            Dim LocalPropertyInstance As StylePropertyStructure = CreatePropertyInstance()
            With LocalPropertyInstance
                ' The mode is copied first, and the matching Set call below then fills in only the
                ' data that mode needs.
                .ApplicationMode = ApplicationModeFld.Value
                Select Case .ApplicationMode
                    Case StylePropertyStructure.StylePropertyApplicationMode.DoNotSet
                        .SetDoNotSet()
                    Case StylePropertyStructure.StylePropertyApplicationMode.KeepOriginal
                        .SetKeepOriginal()
                    Case StylePropertyStructure.StylePropertyApplicationMode.Constant
                        Select Case ValueType
                            Case StylePropertyValueType.FontName
                                .SetConstant(DropDownFld.Value)
                            Case StylePropertyValueType.FormatString
                                ' Format strings are read through TextValue rather than Value,
                                ' because Initialize makes this drop-down editable and adds plain
                                ' text items. A string the user typed in therefore survives.
                                .SetConstant(DropDownFld.TextValue)
                            Case StylePropertyValueType.HorizontalAlignment
                                .SetConstant(DropDownFld.Value)
                            Case StylePropertyValueType.VerticalAlignment
                                .SetConstant(DropDownFld.Value)
                            Case StylePropertyValueType.Number
                                .SetConstant(NumberFld.Value)
                            Case StylePropertyValueType.Color
                                .SetConstant(ColorFld.Value)
                            Case StylePropertyValueType.LineType
                                .SetConstant(DropDownFld.Value)
                            Case StylePropertyValueType.TexturePattern
                                .SetConstant(DropDownFld.Value)
                            Case StylePropertyValueType.YesNo
                                .SetConstant(DropDownFld.Value)
                        End Select
                    Case StylePropertyStructure.StylePropertyApplicationMode.Expression
                        ' In Expression mode only the expression is stored. Whatever the constant
                        ' editors hold is ignored.
                        .SetExpression(ExpressionFld.Value)
                End Select
            End With

            Return LocalPropertyInstance
        End Get
        Set(value As StylePropertyStructure)
            If value Is Nothing Then
                ' A Nothing value is replaced with a default instance of the subtype for the
                ' current ValueType, so the controls are reset to that default rather than left
                ' unchanged.
                value = CreatePropertyInstance()
            End If

            With value
                ' The mode drop-down is set before the value editors. In DoNotSet and KeepOriginal
                ' modes nothing else is written, and the value editors keep whatever they last
                ' held.
                ApplicationModeFld.Value = .ApplicationMode
                Select Case .ApplicationMode
                    Case StylePropertyStructure.StylePropertyApplicationMode.Constant
                        ' Each branch casts to the subtype that CreatePropertyInstance returns for
                        ' the same ValueType. A value whose subtype does not match ValueType is
                        ' therefore not suitable input here.
                        Select Case ValueType
                            Case StylePropertyValueType.Color
                                ColorFld.Value = value.CastAs(Of ColorStylePropertyStructure).Constant
                            Case StylePropertyValueType.YesNo
                                DropDownFld.Value = value.CastAs(Of BooleanStylePropertyStructure).Constant
                            Case StylePropertyValueType.FontName
                                DropDownFld.Value = value.CastAs(Of StringStylePropertyStructure).Constant
                            Case StylePropertyValueType.HorizontalAlignment
                                DropDownFld.Value = value.CastAs(Of HorizontalContentAlignmentStylePropertyStructure).Constant
                            Case StylePropertyValueType.VerticalAlignment
                                DropDownFld.Value = value.CastAs(Of VerticalContentAlignmentStylePropertyStructure).Constant
                            Case StylePropertyValueType.FormatString
                                ' This mirrors the getter: the format string goes into TextValue,
                                ' so text that is not in the item list is still shown.
                                DropDownFld.TextValue = value.CastAs(Of StringStylePropertyStructure).Constant
                            Case StylePropertyValueType.TexturePattern
                                DropDownFld.Value = value.CastAs(Of TexturePatternStylePropertyStructure).Constant
                            Case StylePropertyValueType.Number
                                NumberFld.Value = value.CastAs(Of Int16StylePropertyStructure).Constant
                            Case StylePropertyValueType.LineType
                                DropDownFld.Value = value.CastAs(Of LineTypeStylePropertyStructure).Constant
                        End Select
                    Case StylePropertyStructure.StylePropertyApplicationMode.Expression
                        ExpressionFld.Value = .Expression
                End Select
            End With
        End Set
    End Property

    ''' <summary>
    ''' Must be set before Initialize and before Value is used, because both of them branch on it.
    ''' Changing it afterwards does not refill DropDownFld.
    ''' </summary>
    Friend Property ValueType As StylePropertyValueType
        Get
            Return m_ValueType
        End Get
        Set(value As StylePropertyValueType)
            m_ValueType = value
        End Set
    End Property
    Friend Property Image As Image
        Get
            Return ImagePbx.Image
        End Get
        Set(value As Image)
            ImagePbx.Image = value
        End Set
    End Property
    Friend Property Title As String
        Get
            Return TitleLbl.Text
        End Get
        Set(value As String)
            ' The stored text is the localized form of the given key, so the getter returns
            ' localized text, not the key that was passed in.
            TitleLbl.Text = RuntimeContext.Localize(value)
        End Set
    End Property
    ''' <summary>
    ''' Passes straight through to NumberFld, which limits the constant entered in Number mode to an
    ''' Int16 range.
    ''' </summary>
    Friend Property MinimumNumber As Int16
        Get
            Return NumberFld.MinimumValue
        End Get
        Set(value As Int16)
            NumberFld.MinimumValue = value
        End Set
    End Property
    Friend Property MaximumNumber As Int16
        Get
            Return NumberFld.MaximumValue
        End Get
        Set(value As Int16)
            NumberFld.MaximumValue = value
        End Set
    End Property

    ''' <summary>
    ''' Refills ApplicationModeFld with the four modes, then refills DropDownFld for the current
    ''' ValueType and selects a default item. Color and Number have no branch here because ColorFld
    ''' and NumberFld need no item list.
    ''' </summary>
    Friend Sub Initialize()
        With ApplicationModeFld
            .ClearItems()
            .AddItem(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.StylePropertyStructure.StylePropertyApplicationMode.DoNotSet@]"), StylePropertyStructure.StylePropertyApplicationMode.DoNotSet))
            .AddItem(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.StylePropertyStructure.StylePropertyApplicationMode.KeepOriginal@]"), StylePropertyStructure.StylePropertyApplicationMode.KeepOriginal))
            .AddItem(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.StylePropertyStructure.StylePropertyApplicationMode.Constant@]"), StylePropertyStructure.StylePropertyApplicationMode.Constant))
            .AddItem(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.StylePropertyStructure.StylePropertyApplicationMode.Expression@]"), StylePropertyStructure.StylePropertyApplicationMode.Expression))
            ' DropDownList restricts the mode to the four listed items, so
            ' ApplicationModeFld.Value always holds one of the enum values.
            .DropDownStyle = ComboBoxStyle.DropDownList
        End With

        If ValueType = StylePropertyValueType.YesNo Then
            With DropDownFld
                .ClearItems()
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.General.No@]"), False))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Phrase.General.Yes@]"), True))
                .Value = False
                .DropDownStyle = ComboBoxStyle.DropDownList
            End With
        End If

        If ValueType = StylePropertyValueType.FontName Then
            With DropDownFld
                .ClearItems()
                ' The installed font collection is disposed once the loop ends. Only each family's
                ' name is kept, as both the display text and the value.
                Using Fc As System.Drawing.Text.InstalledFontCollection = New System.Drawing.Text.InstalledFontCollection()
                    For Each FontFamily In Fc.Families
                        .AddItem(New DropDownItem(FontFamily.Name, FontFamily.Name))
                        ' The first family added becomes the selection, because HasSelection is
                        ' only false until then. After that, the default is the first installed
                        ' font the collection enumerates.
                        If Not .HasSelection() Then
                            .Value = FontFamily.Name
                        End If
                    Next
                End Using
                .DropDownStyle = ComboBoxStyle.DropDownList
            End With
        End If

        If ValueType = StylePropertyValueType.HorizontalAlignment Then
            With DropDownFld
                .ClearItems()
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.HorizontalContentAlignment.Left@]"), HorizontalContentAlignment.Left))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.HorizontalContentAlignment.Centered@]"), HorizontalContentAlignment.Centered))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.HorizontalContentAlignment.Right@]"), HorizontalContentAlignment.Right))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.HorizontalContentAlignment.Justified@]"), HorizontalContentAlignment.Justified))
                .Value = HorizontalContentAlignment.Left
                .DropDownStyle = ComboBoxStyle.DropDownList
            End With
        End If

        If ValueType = StylePropertyValueType.VerticalAlignment Then
            With DropDownFld
                .ClearItems()
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.VerticalContentAlignment.Top@]"), VerticalContentAlignment.Top))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.VerticalContentAlignment.Middle@]"), VerticalContentAlignment.Middle))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.VerticalContentAlignment.Bottom@]"), VerticalContentAlignment.Bottom))
                .Value = VerticalContentAlignment.Top
                .DropDownStyle = ComboBoxStyle.DropDownList
            End With
        End If

        ' Offers a fixed list of numeric and date/time format strings as suggestions.
        If ValueType = StylePropertyValueType.FormatString Then
            With DropDownFld
                .ClearItems()
                .AddTextItem("c")
                .AddTextItem("d")
                .AddTextItem("e")
                .AddTextItem("f")
                .AddTextItem("g")
                .AddTextItem("n")
                .AddTextItem("p")
                .AddTextItem("r")
                .AddTextItem("x")
                .AddTextItem("0")
                .AddTextItem("#")
                .AddTextItem("#.#")
                .AddTextItem("#.00")
                .AddTextItem("#,##0.00")
                .AddTextItem("d")
                .AddTextItem("D")
                .AddTextItem("f")
                .AddTextItem("F")
                .AddTextItem("g")
                .AddTextItem("G")
                .AddTextItem("m")
                .AddTextItem("o")
                .AddTextItem("r")
                .AddTextItem("s")
                .AddTextItem("t")
                .AddTextItem("T")
                .AddTextItem("u")
                .AddTextItem("U")
                .AddTextItem("dd.MM.yyyy")
                .AddTextItem("dd.MM.yyyy HH:mm")
                .AddTextItem("d/M/yyyy")
                .AddTextItem("d/M/yyyy hh:mm tt")
                .AddTextItem("M/d/yyyy")
                .AddTextItem("M/d/yyyy hh:mm tt")
                .AddTextItem("yyyy-MM-dd")
                .AddTextItem("yyyy-MM-dd HH:mm")
                .AddTextItem("d-M-yyyy")
                .AddTextItem("d-M-yyyy HH:mm")
                ' DropDown, unlike DropDownList, lets the user type a format string that is not in
                ' the list. The Value getter reads it through TextValue.
                .DropDownStyle = ComboBoxStyle.DropDown
            End With
        End If

        If ValueType = StylePropertyValueType.TexturePattern Then
            With DropDownFld
                .ClearItems()
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.TexturePattern.None@]"), TexturePattern.None))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.TexturePattern.Solid@]"), TexturePattern.Solid))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.TexturePattern.HorizontalStripes@]"), TexturePattern.HorizontalStripes))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.TexturePattern.VerticalStripes@]"), TexturePattern.VerticalStripes))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.TexturePattern.DiagonalUpwardStripes@]"), TexturePattern.DiagonalUpwardStripes))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.TexturePattern.DiagonalDownwardStripes@]"), TexturePattern.DiagonalDownwardStripes))
                ' None is the default pattern until the Value setter supplies a constant.
                .Value = TexturePattern.None
                .DropDownStyle = ComboBoxStyle.DropDownList
            End With
        End If

        If ValueType = StylePropertyValueType.LineType Then
            With DropDownFld
                .ClearItems()
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.LineType.None@]"), LineType.None))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.LineType.SingleSolid@]"), LineType.SingleSolid))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.LineType.SingleDotted@]"), LineType.SingleDotted))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.LineType.SingleDashed@]"), LineType.SingleDashed))
                .AddItem(New DropDownItem(RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.LineType.DoubleSolid@]"), LineType.DoubleSolid))
                ' None is the default line type until the Value setter supplies a constant.
                .Value = LineType.None
                .DropDownStyle = ComboBoxStyle.DropDownList
            End With
        End If
    End Sub

    ''' <summary>
    ''' Lays the controls out as two rows. The mode selector sits at the top right, and the value
    ''' editors sit at the bottom, in the same column as the mode selector.
    ''' </summary>
    Friend Sub PerformLayouting()
        With ImagePbx
            ' The 16x16 icon is moved down by 5 scaled pixels and sits at the far left, before the
            ' title, which starts at 25 scaled pixels.
            .Top = DpiContext.Scale(5)
            .Left = 0
            .Width = DpiContext.Scale(16)
            .Height = DpiContext.Scale(16)
        End With

        With ApplicationModeFld
            ' The mode selector takes 64% of the client width and is right-aligned. For a width of
            ' 400 it is 256 wide with Left = 144, and the title gets 28%, which is 112.
            .Width = ClientRectangle.Width * 0.64D
            .Height = DpiContext.Scale(27)
            .Top = 0
            .Left = ClientRectangle.Width - .Width
            .PerformLayouting()
        End With

        With TitleLbl
            .Width = ClientRectangle.Width * 0.28D
            .Height = DpiContext.Scale(27)
            .Top = 0
            .Left = DpiContext.Scale(25)
        End With

        With ExpressionFld
            ' The four value editors copy the mode selector's size and left edge, so this block
            ' must run after ApplicationModeFld has been sized. They stack on top of each other,
            ' and UpdateUi keeps at most one of them visible.
            .Size = ApplicationModeFld.Size
            .Left = ApplicationModeFld.Left
            ' Top is computed from the height the field has just been given. The editor's bottom
            ' edge therefore lines up with the control's bottom edge.
            .Top = ClientRectangle.Height - .Height
            .PerformLayouting()
        End With

        With ColorFld
            .Size = ApplicationModeFld.Size
            .Left = ApplicationModeFld.Left
            .Top = ClientRectangle.Height - .Height
            .PerformLayouting()
        End With

        With DropDownFld
            .Size = ApplicationModeFld.Size
            .Left = ApplicationModeFld.Left
            .Top = ClientRectangle.Height - .Height
            .PerformLayouting()
        End With

        With NumberFld
            .Size = ApplicationModeFld.Size
            .Left = ApplicationModeFld.Left
            .Top = ClientRectangle.Height - .Height
            .PerformLayouting()
        End With
    End Sub

    ''' <summary>
    ''' Maps each ValueType to the structure subtype used by both sides of Value. FontName and
    ''' FormatString share the string subtype.
    ''' </summary>
    Private Function CreatePropertyInstance() As StylePropertyStructure
        Select Case ValueType
            Case StylePropertyValueType.FontName, StylePropertyValueType.FormatString
                Return New StringStylePropertyStructure()
            Case StylePropertyValueType.Number
                Return New Int16StylePropertyStructure()
            Case StylePropertyValueType.Color
                Return New ColorStylePropertyStructure()
            Case StylePropertyValueType.HorizontalAlignment
                Return New HorizontalContentAlignmentStylePropertyStructure()
            Case StylePropertyValueType.LineType
                Return New LineTypeStylePropertyStructure()
            Case StylePropertyValueType.TexturePattern
                Return New TexturePatternStylePropertyStructure()
            Case StylePropertyValueType.VerticalAlignment
                Return New VerticalContentAlignmentStylePropertyStructure()
            Case StylePropertyValueType.YesNo
                Return New BooleanStylePropertyStructure()
            Case Else
                ' This is reached only for a byte value outside the enum's defined members.
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Only one case blocks the caller: Expression mode with no expression entered. In that case a
    ''' warning is shown and False is returned. Constant values are not checked here.
    ''' </summary>
    Friend Function PerformValidation() As Boolean
        If ApplicationModeFld.GetValueAs(Of StylePropertyStructure.StylePropertyApplicationMode) = StylePropertyStructure.StylePropertyApplicationMode.Expression AndAlso ExpressionFld.Value Is Nothing Then
            ' The title minus its last character goes into the message. For example, a label
            ' showing "Font:" is quoted as "Font".
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.StylePropertyEditor.ValidationMessage.EnterExpression@]", TitleLbl.Text.Substring(0, TitleLbl.Text.Length - 1)), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Decides which single editor is visible from the pair (mode, ValueType). DoNotSet and
    ''' KeepOriginal show no editor. Expression shows ExpressionFld. Constant shows ColorFld,
    ''' NumberFld or DropDownFld depending on the type.
    ''' </summary>
    Private Sub UpdateUi()
        Dim AppMode As StylePropertyStructure.StylePropertyApplicationMode = ApplicationModeFld.GetValueAs(Of StylePropertyStructure.StylePropertyApplicationMode)()

        ' These three are hidden first. ColorFld is not reset here, but every path through the
        ' next branches sets its visibility anyway.
        NumberFld.Visible = False
        DropDownFld.Visible = False
        ExpressionFld.Visible = False

        If AppMode = StylePropertyStructure.StylePropertyApplicationMode.Expression Then
            ExpressionFld.Visible = True
        Else
            ExpressionFld.Visible = False
        End If

        If ValueType = StylePropertyValueType.Color AndAlso AppMode = StylePropertyStructure.StylePropertyApplicationMode.Constant Then
            ColorFld.Visible = True
        Else
            ColorFld.Visible = False
        End If

        ' Every ValueType except Color and Number uses the shared drop-down. This list has to
        ' match the drop-down cases in Initialize and in Value.
        If AppMode = StylePropertyStructure.StylePropertyApplicationMode.Constant AndAlso (ValueType = StylePropertyValueType.FontName OrElse ValueType = StylePropertyValueType.HorizontalAlignment OrElse ValueType = StylePropertyValueType.VerticalAlignment OrElse ValueType = StylePropertyValueType.FormatString OrElse ValueType = StylePropertyValueType.TexturePattern OrElse ValueType = StylePropertyValueType.LineType OrElse ValueType = StylePropertyValueType.YesNo) Then
            DropDownFld.Visible = True
        Else
            DropDownFld.Visible = False
        End If

        If AppMode = StylePropertyStructure.StylePropertyApplicationMode.Constant AndAlso ValueType = StylePropertyValueType.Number Then
            NumberFld.Visible = True
        Else
            NumberFld.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Changing the mode only changes which editor is visible. The editors' contents are kept, so
    ''' switching back to Constant still shows the earlier value.
    ''' </summary>
    Private Sub ApplicationModeFld_SelectionChanged() Handles ApplicationModeFld.SelectionChanged
        UpdateUi()
    End Sub
End Class
End Namespace
