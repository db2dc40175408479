' Lets the user edit a data table cell style through a tabbed control whose fields sit on Text,
' Background, Borders and Padding tabs, plus an optional General tab holding a style name. The
' Value property builds a DataTableCellStyleStructure from the fields when read, and copies a
' structure into the fields when written. ManageGlobalStyle has to be set before Initialize, which
' removes the General tab when the flag is False, then sets each field's value type, icon, title
' and numeric limits. PerformLayouting places every field from the control's client size and
' DpiContext scaling. PerformValidation checks the name first and then asks each field on the
' remaining tabs to validate itself.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Partial Friend Class DataTableCellStyleEditor
    Inherits BaseControl

#Region "Properties"
    ''' <summary>
    ''' The getter creates a new structure on every read from the fields' current values, with
    ''' nothing cached, so each read shows the latest edits. Because a fresh object is returned,
    ''' changing the returned structure does not change the fields; assign it back through the
    ''' setter to apply it.
    ''' </summary>
    Friend Property Value As DataTableCellStyleStructure
        Get
            Return New DataTableCellStyleStructure With {
                .FontName = MainTab_TextTpg_FontNameFld.Value,
                .FontSize = MainTab_TextTpg_FontSizeFld.Value,
                .TextColor = MainTab_TextTpg_TextColorFld.Value,
                .HorizontalContentAlignment = MainTab_TextTpg_HorizontalAlignmentFld.Value,
                .VerticalContentAlignment = MainTab_TextTpg_VerticalAlignmentFld.Value,
                .FontBold = MainTab_TextTpg_FontBoldFld.Value,
                .FontItalic = MainTab_TextTpg_FontItalicFld.Value,
                .FontUnderlined = MainTab_TextTpg_FontUnderlinedFld.Value,
                .Format = MainTab_TextTpg_FormatFld.Value,
                .WrapText = MainTab_TextTpg_WrapTextFld.Value,
                .BackgroundPattern = MainTab_BackgroundTpg_BackgroundPatternFld.Value,
                .BackgroundColor = MainTab_BackgroundTpg_BackgroundColorFld.Value,
                .TopBorderLineType = MainTab_BordersTpg_TopBorderLineTypeFld.Value,
                .TopBorderWidth = MainTab_BordersTpg_TopBorderWidthFld.Value,
                .TopBorderColor = MainTab_BordersTpg_TopBorderColorFld.Value,
                .BottomBorderLineType = MainTab_BordersTpg_BottomBorderLineTypeFld.Value,
                .BottomBorderWidth = MainTab_BordersTpg_BottomBorderWidthFld.Value,
                .BottomBorderColor = MainTab_BordersTpg_BottomBorderColorFld.Value,
                .LeftBorderLineType = MainTab_BordersTpg_LeftBorderLineTypeFld.Value,
                .LeftBorderWidth = MainTab_BordersTpg_LeftBorderWidthFld.Value,
                .LeftBorderColor = MainTab_BordersTpg_LeftBorderColorFld.Value,
                .RightBorderLineType = MainTab_BordersTpg_RightBorderLineTypeFld.Value,
                .RightBorderWidth = MainTab_BordersTpg_RightBorderWidthFld.Value,
                .RightBorderColor = MainTab_BordersTpg_RightBorderColorFld.Value,
                .TopPadding = MainTab_PaddingTpg_TopPaddingFld.Value,
                .BottomPadding = MainTab_PaddingTpg_BottomPaddingFld.Value,
                .LeftPadding = MainTab_PaddingTpg_LeftPaddingFld.Value,
                .RightPadding = MainTab_PaddingTpg_RightPaddingFld.Value
            }
        End Get
        Set(ByVal value As DataTableCellStyleStructure)
            ' Copying into a local lets the setter swap Nothing for a default structure without
            ' touching the caller's argument.
            Dim [structure] As DataTableCellStyleStructure = value
            ' Assigning Nothing does not throw; it resets every field to whatever the
            ' parameterless constructor of DataTableCellStyleStructure leaves in each property.
            If [structure] Is Nothing Then [structure] = New DataTableCellStyleStructure()
            ' The assignments mirror the getter's property list one for one. Adding a style
            ' property means changing both lists, plus a configuration block in Initialize and a
            ' placement block in PerformLayouting, or the new value will not round-trip.
            With [structure]
                MainTab_TextTpg_FontNameFld.Value = .FontName
                MainTab_TextTpg_FontSizeFld.Value = .FontSize
                MainTab_TextTpg_TextColorFld.Value = .TextColor
                MainTab_TextTpg_HorizontalAlignmentFld.Value = .HorizontalContentAlignment
                MainTab_TextTpg_VerticalAlignmentFld.Value = .VerticalContentAlignment
                MainTab_TextTpg_FontBoldFld.Value = .FontBold
                MainTab_TextTpg_FontItalicFld.Value = .FontItalic
                MainTab_TextTpg_FontUnderlinedFld.Value = .FontUnderlined
                MainTab_TextTpg_FormatFld.Value = .Format
                MainTab_TextTpg_WrapTextFld.Value = .WrapText
                MainTab_BackgroundTpg_BackgroundPatternFld.Value = .BackgroundPattern
                MainTab_BackgroundTpg_BackgroundColorFld.Value = .BackgroundColor
                MainTab_BordersTpg_TopBorderLineTypeFld.Value = .TopBorderLineType
                MainTab_BordersTpg_TopBorderWidthFld.Value = .TopBorderWidth
                MainTab_BordersTpg_TopBorderColorFld.Value = .TopBorderColor
                MainTab_BordersTpg_BottomBorderLineTypeFld.Value = .BottomBorderLineType
                MainTab_BordersTpg_BottomBorderWidthFld.Value = .BottomBorderWidth
                MainTab_BordersTpg_BottomBorderColorFld.Value = .BottomBorderColor
                MainTab_BordersTpg_LeftBorderLineTypeFld.Value = .LeftBorderLineType
                MainTab_BordersTpg_LeftBorderWidthFld.Value = .LeftBorderWidth
                MainTab_BordersTpg_LeftBorderColorFld.Value = .LeftBorderColor
                MainTab_BordersTpg_RightBorderLineTypeFld.Value = .RightBorderLineType
                MainTab_BordersTpg_RightBorderWidthFld.Value = .RightBorderWidth
                MainTab_BordersTpg_RightBorderColorFld.Value = .RightBorderColor
                MainTab_PaddingTpg_TopPaddingFld.Value = .TopPadding
                MainTab_PaddingTpg_BottomPaddingFld.Value = .BottomPadding
                MainTab_PaddingTpg_LeftPaddingFld.Value = .LeftPadding
                MainTab_PaddingTpg_RightPaddingFld.Value = .RightPadding
            End With
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the name field directly, with no copy kept elsewhere. The field exists even
    ''' when ManageGlobalStyle is False and its tab was removed, so the value is still stored but
    ''' not shown to the user.
    ''' </summary>
    Friend Property NameContent As String
        Get
            Return MainTab_GeneralTpg_NameFld.Value
        End Get
        Set(ByVal value As String)
            MainTab_GeneralTpg_NameFld.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Read in three places: Initialize removes the General tab when it is False, PerformLayouting
    ''' lays out the name field only when it is True, and PerformValidation requires a name only
    ''' when it is True. Set it before Initialize; changing it later does not bring the removed tab
    ''' back.
    ''' </summary>
    Friend Property ManageGlobalStyle As Boolean = False

#End Region 'Properties

#Region "Public Methods"
    Friend Sub Initialize()
        ' Removing the page from MainTab.TabPages hides it and also takes it out of the tab loop
        ' in PerformValidation, so the name field is then never reached by that loop.
        If Not ManageGlobalStyle Then MainTab.TabPages.Remove(MainTab_GeneralTpg)

        ' The General tab labels are localized even when the tab was just removed, so the texts
        ' are in place regardless of the flag.
        MainTab_GeneralTpg.Text = RuntimeContext.Localize("[@Designer.Ui.DataTableCellStyleEditor.GeneralTpg@]")
        MainTab_GeneralTpg_NameLbl.Text = RuntimeContext.Localize("[@Designer.Ui.DataTableCellStyleEditor.Name@]:")

        ' Tab captions are localized immediately through RuntimeContext.Localize, while field
        ' titles below are handed over as raw bracketed keys.
        MainTab_TextTpg.Text = RuntimeContext.Localize("[@Designer.Ui.DataTableCellStyleEditor.TextTpg@]")
        MainTab_BackgroundTpg.Text = RuntimeContext.Localize("[@Designer.Ui.DataTableCellStyleEditor.BackgroundTpg@]")
        MainTab_BordersTpg.Text = RuntimeContext.Localize("[@Designer.Ui.DataTableCellStyleEditor.BordersTpg@]")
        MainTab_PaddingTpg.Text = RuntimeContext.Localize("[@Designer.Ui.DataTableCellStyleEditor.PaddingTpg@]")

        ' Each block sets the field's value type, image and title and then calls the field's own
        ' Initialize last. Every block in this method keeps that order, so new settings belong
        ' before the call.
        With MainTab_TextTpg_FontNameFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.FontName
            .Image = My.Resources.Image_FontName_016
            ' The title is given as an unlocalized key in brackets with a trailing colon, unlike
            ' the tab captions above.
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.FontName@]:"
            .Initialize()
        End With

        With MainTab_TextTpg_FontSizeFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Number
            .Image = My.Resources.Image_FontSize_016
            ' Font size is limited to the range 1 through Short.MaxValue, which is 32767, so zero
            ' and negative sizes fall outside the field's range.
            .MinimumNumber = 1
            .MaximumNumber = Short.MaxValue
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.FontSize@]:"
            .Initialize()
        End With

        With MainTab_TextTpg_TextColorFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Color
            .Image = My.Resources.Image_TextForegroundColor_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.TextColor@]:"
            .Initialize()
        End With

        With MainTab_TextTpg_HorizontalAlignmentFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.HorizontalAlignment
            .Image = My.Resources.Image_HorizontalContentAlignment_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.HorizontalAlignment@]:"
            .Initialize()
        End With

        With MainTab_TextTpg_VerticalAlignmentFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.VerticalAlignment
            .Image = My.Resources.Image_VerticalContentAlignment_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.VerticalAlignment@]:"
            .Initialize()
        End With

        ' Bold, italic, underline and wrap text all use the YesNo value type, matching the
        ' Boolean-style settings they feed in the structure.
        With MainTab_TextTpg_FontBoldFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.YesNo
            .Image = My.Resources.Image_FontBold_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.FontBold@]:"
            .Initialize()
        End With

        With MainTab_TextTpg_FontItalicFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.YesNo
            .Image = My.Resources.Image_FontItalic_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.FontItalic@]:"
            .Initialize()
        End With

        With MainTab_TextTpg_FontUnderlinedFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.YesNo
            .Image = My.Resources.Image_FontUnderlined_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.FontUnderlined@]:"
            .Initialize()
        End With

        With MainTab_TextTpg_FormatFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.FormatString
            .Image = My.Resources.Image_ValueFormat_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.Format@]:"
            .Initialize()
        End With

        With MainTab_TextTpg_WrapTextFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.YesNo
            .Image = My.Resources.Image_WrapText_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.WrapText@]:"
            .Initialize()
        End With

        ' The background tab has only two fields, pattern and colour, each with its own icon.
        With MainTab_BackgroundTpg_BackgroundPatternFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.TexturePattern
            .Image = My.Resources.Image_TexturePattern_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.BackgroundPattern@]:"
            .Initialize()
        End With

        With MainTab_BackgroundTpg_BackgroundColorFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Color
            .Image = My.Resources.Image_Color_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.BackgroundColor@]:"
            .Initialize()
        End With

        With MainTab_BordersTpg_TopBorderLineTypeFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.LineType
            .Image = My.Resources.Image_TopBorder_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.TopBorderLineType@]:"
            .Initialize()
        End With

        ' Width and colour fields under each border set Image to Nothing. Only the line-type field
        ' of each border carries an icon, which is the pattern all four borders repeat.
        With MainTab_BordersTpg_TopBorderWidthFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Number
            .Image = Nothing
            .MinimumNumber = 1
            ' Border width is limited to 1 through 100. The same limits are repeated for the
            ' bottom, left and right borders, so a change here should be made to all four.
            .MaximumNumber = 100
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.TopBorderWidth@]:"
            .Initialize()
        End With

        With MainTab_BordersTpg_TopBorderColorFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Color
            .Image = Nothing
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.TopBorderColor@]:"
            .Initialize()
        End With

        With MainTab_BordersTpg_BottomBorderLineTypeFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.LineType
            .Image = My.Resources.Image_BottomBorder_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.BottomBorderLineType@]:"
            .Initialize()
        End With

        With MainTab_BordersTpg_BottomBorderWidthFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Number
            .Image = Nothing
            .MinimumNumber = 1
            .MaximumNumber = 100
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.BottomBorderWidth@]:"
            .Initialize()
        End With

        With MainTab_BordersTpg_BottomBorderColorFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Color
            .Image = Nothing
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.BottomBorderColor@]:"
            .Initialize()
        End With

        With MainTab_BordersTpg_LeftBorderLineTypeFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.LineType
            .Image = My.Resources.Image_LeftBorder_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.LeftBorderLineType@]:"
            .Initialize()
        End With

        With MainTab_BordersTpg_LeftBorderWidthFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Number
            .Image = Nothing
            .MinimumNumber = 1
            .MaximumNumber = 100
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.LeftBorderWidth@]:"
            .Initialize()
        End With

        With MainTab_BordersTpg_LeftBorderColorFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Color
            .Image = Nothing
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.LeftBorderColor@]:"
            .Initialize()
        End With

        With MainTab_BordersTpg_RightBorderLineTypeFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.LineType
            .Image = My.Resources.Image_RightBorder_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.RightBorderLineType@]:"
            .Initialize()
        End With

        With MainTab_BordersTpg_RightBorderWidthFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Number
            .Image = Nothing
            .MinimumNumber = 1
            .MaximumNumber = 100
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.RightBorderWidth@]:"
            .Initialize()
        End With

        With MainTab_BordersTpg_RightBorderColorFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Color
            .Image = Nothing
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.RightBorderColor@]:"
            .Initialize()
        End With

        ' Padding fields set no MinimumNumber or MaximumNumber, so their range is whatever
        ' StylePropertyEditor uses by default, unlike font size and border widths.
        With MainTab_PaddingTpg_TopPaddingFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Number
            .Image = My.Resources.Image_TopPadding_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.TopPadding@]:"
            .Initialize()
        End With

        With MainTab_PaddingTpg_BottomPaddingFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Number
            .Image = My.Resources.Image_BottomPadding_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.BottomPadding@]:"
            .Initialize()
        End With

        With MainTab_PaddingTpg_LeftPaddingFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Number
            .Image = My.Resources.Image_LeftPadding_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.LeftPadding@]:"
            .Initialize()
        End With

        With MainTab_PaddingTpg_RightPaddingFld
            .ValueType = StylePropertyEditor.StylePropertyValueType.Number
            .Image = My.Resources.Image_RightPadding_016
            .Title = "[@Designer.Ui.DataTableCellStyleEditor.RightPadding@]:"
            .Initialize()
        End With

    End Sub

    ''' <summary>
    ''' Sizes and places every child from the current client rectangle. Sizes go through
    ''' DpiContext.Scale, so rerunning this after a resize or DPI change recomputes everything from
    ''' scratch.
    ''' </summary>
    Friend Sub PerformLayouting()
        ' The tab control fills the whole client area from the top-left corner, and its caption
        ' font is a bold size-10 UI font scaled by DpiContext.
        With Me.MainTab
            .Left = 0
            .Top = 0
            .Width = Me.ClientRectangle.Width
            .Height = Me.ClientRectangle.Height
            .Font = Me.DpiContext.Scale(FontManager.GetNormalUiFont(10, FontStyle.Bold))
        End With
        ' The name field is laid out only when the General tab is kept. When the tab was removed,
        ' its controls keep whatever bounds they already had.
        If ManageGlobalStyle Then
            With Me.MainTab_GeneralTpg_NameFld
                ' Width is 90% of the client width less 30 scaled units, and the field is
                ' right-aligned with 20 units to spare. With a 500 px client and scale 1:
                ' (500-30)*0.9 = 423, and left = 500-20-423 = 57.
                .Width = System.Convert.ToInt32((Me.ClientRectangle.Width - Me.DpiContext.Scale(30)) * 0.9D)
                .Height = Me.DpiContext.Scale(27)
                .Top = Me.DpiContext.Scale(10)
                .Left = Me.ClientRectangle.Width - Me.DpiContext.Scale(20) - .Width
                .PerformLayouting()
            End With
            With Me.MainTab_GeneralTpg_NameLbl
                .Left = Me.DpiContext.Scale(10)
                ' The label sits at the left margin, 4 scaled units below the field's top, so its
                ' text lines up roughly with the field's content.
                .Top = Me.MainTab_GeneralTpg_NameFld.Top + Me.DpiContext.Scale(4)
            End With
        End If

        With MainTab_TextTpg_FontNameFld
            ' This sets a two-column grid. Each column is half of (width - 65), with a 10-unit
            ' left margin and a 35-unit gap, leaving about 20 units on the right. At 500 px and
            ' scale 1, (435)*0.5 = 217.5, which Convert.ToInt32 rounds to even, giving 218. The
            ' right column then starts at 10+218+35 = 263.
            .Width = System.Convert.ToInt32((Me.ClientRectangle.Width - Me.DpiContext.Scale(65)) * 0.5D)
            .Height = Me.DpiContext.Scale(60)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_TextTpg_FontSizeFld
            ' Each following field copies the first field's Size and goes 10 scaled units below
            ' the previous field's Bottom. This makes the blocks order-dependent: each Top reads a
            ' Bottom set just above it.
            .Size = Me.MainTab_TextTpg_FontNameFld.Size
            .Left = Me.MainTab_TextTpg_FontNameFld.Left
            .Top = Me.MainTab_TextTpg_FontNameFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_TextTpg_TextColorFld
            .Size = Me.MainTab_TextTpg_FontNameFld.Size
            .Left = Me.MainTab_TextTpg_FontNameFld.Left
            .Top = Me.MainTab_TextTpg_FontSizeFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_TextTpg_HorizontalAlignmentFld
            .Size = Me.MainTab_TextTpg_FontNameFld.Size
            .Left = Me.MainTab_TextTpg_FontNameFld.Left
            .Top = Me.MainTab_TextTpg_TextColorFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_TextTpg_VerticalAlignmentFld
            .Size = Me.MainTab_TextTpg_FontNameFld.Size
            .Left = Me.MainTab_TextTpg_FontNameFld.Left
            .Top = Me.MainTab_TextTpg_HorizontalAlignmentFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        ' The second column starts level with the font name field and sits 35 scaled units to the
        ' right of its Right edge. Bold, italic, underline, format and wrap text stack down from
        ' there.
        With MainTab_TextTpg_FontBoldFld
            .Size = Me.MainTab_TextTpg_FontNameFld.Size
            .Left = Me.MainTab_TextTpg_FontNameFld.Right + Me.DpiContext.Scale(35)
            .Top = Me.MainTab_TextTpg_FontNameFld.Top
            .PerformLayouting()
        End With
        With MainTab_TextTpg_FontItalicFld
            .Size = Me.MainTab_TextTpg_FontNameFld.Size
            .Left = Me.MainTab_TextTpg_FontBoldFld.Left
            .Top = Me.MainTab_TextTpg_FontBoldFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_TextTpg_FontUnderlinedFld
            .Size = Me.MainTab_TextTpg_FontNameFld.Size
            .Left = Me.MainTab_TextTpg_FontBoldFld.Left
            .Top = Me.MainTab_TextTpg_FontItalicFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        ' Format and wrap text keep the font name field's size and the bold field's Left, so the
        ' whole right column stays aligned to the first field in each column.
        With MainTab_TextTpg_FormatFld
            .Size = Me.MainTab_TextTpg_FontNameFld.Size
            .Left = Me.MainTab_TextTpg_FontBoldFld.Left
            .Top = Me.MainTab_TextTpg_FontUnderlinedFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_TextTpg_WrapTextFld
            .Size = Me.MainTab_TextTpg_FontNameFld.Size
            .Left = Me.MainTab_TextTpg_FontBoldFld.Left
            .Top = Me.MainTab_TextTpg_FormatFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With

        ' The background tab reuses the half-width formula but fills only the left column, with
        ' the colour field 10 units under the pattern field.
        With MainTab_BackgroundTpg_BackgroundPatternFld
            .Width = System.Convert.ToInt32((Me.ClientRectangle.Width - Me.DpiContext.Scale(65)) * 0.5D)
            .Height = Me.DpiContext.Scale(60)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_BackgroundTpg_BackgroundColorFld
            .Size = Me.MainTab_BackgroundTpg_BackgroundPatternFld.Size
            .Left = Me.MainTab_BackgroundTpg_BackgroundPatternFld.Left
            .Top = Me.MainTab_BackgroundTpg_BackgroundPatternFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With

        ' On the borders tab, top and bottom borders fill the left column as three stacked fields
        ' each. Every field copies the top line-type field's size.
        With MainTab_BordersTpg_TopBorderLineTypeFld
            .Width = System.Convert.ToInt32((Me.ClientRectangle.Width - Me.DpiContext.Scale(65)) * 0.5D)
            .Height = Me.DpiContext.Scale(60)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_BordersTpg_TopBorderWidthFld
            .Size = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size
            .Left = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Left
            .Top = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_BordersTpg_TopBorderColorFld
            .Size = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size
            .Left = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Left
            .Top = Me.MainTab_BordersTpg_TopBorderWidthFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_BordersTpg_BottomBorderLineTypeFld
            .Size = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size
            .Left = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Left
            .Top = Me.MainTab_BordersTpg_TopBorderColorFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_BordersTpg_BottomBorderWidthFld
            .Size = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size
            .Left = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Left
            .Top = Me.MainTab_BordersTpg_BottomBorderLineTypeFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_BordersTpg_BottomBorderColorFld
            .Size = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size
            .Left = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Left
            .Top = Me.MainTab_BordersTpg_BottomBorderWidthFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        ' The left border group starts the right column at the top line-type field's Top, 35
        ' scaled units past its Right edge. The right border group continues below it, so each
        ' column holds six fields.
        With MainTab_BordersTpg_LeftBorderLineTypeFld
            .Size = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size
            .Left = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Right + Me.DpiContext.Scale(35)
            .Top = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Top
            .PerformLayouting()
        End With
        With MainTab_BordersTpg_LeftBorderWidthFld
            .Size = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size
            .Left = Me.MainTab_BordersTpg_LeftBorderLineTypeFld.Left
            .Top = Me.MainTab_BordersTpg_LeftBorderLineTypeFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_BordersTpg_LeftBorderColorFld
            .Size = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size
            .Left = Me.MainTab_BordersTpg_LeftBorderLineTypeFld.Left
            .Top = Me.MainTab_BordersTpg_LeftBorderWidthFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_BordersTpg_RightBorderLineTypeFld
            .Size = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size
            ' Right border fields reuse the left line-type field's Left, which keeps them in the
            ' right column rather than under the top and bottom groups.
            .Left = Me.MainTab_BordersTpg_LeftBorderLineTypeFld.Left
            .Top = Me.MainTab_BordersTpg_LeftBorderColorFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_BordersTpg_RightBorderWidthFld
            .Size = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size
            .Left = Me.MainTab_BordersTpg_LeftBorderLineTypeFld.Left
            .Top = Me.MainTab_BordersTpg_RightBorderLineTypeFld.Bottom + Me.DpiContext.Scale(10)

            .PerformLayouting()
        End With
        With MainTab_BordersTpg_RightBorderColorFld
            .Size = Me.MainTab_BordersTpg_TopBorderLineTypeFld.Size
            .Left = Me.MainTab_BordersTpg_LeftBorderLineTypeFld.Left
            .Top = Me.MainTab_BordersTpg_RightBorderWidthFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With

        ' The padding tab is a single left column of four fields, top, bottom, left, right,
        ' stacked with the same 10-unit spacing and half-width size as the other tabs.
        With MainTab_PaddingTpg_TopPaddingFld
            .Width = System.Convert.ToInt32((Me.ClientRectangle.Width - Me.DpiContext.Scale(65)) * 0.5D)
            .Height = Me.DpiContext.Scale(60)
            .Left = Me.DpiContext.Scale(10)
            .Top = Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_PaddingTpg_BottomPaddingFld
            .Size = Me.MainTab_PaddingTpg_TopPaddingFld.Size
            .Left = Me.MainTab_PaddingTpg_TopPaddingFld.Left
            .Top = Me.MainTab_PaddingTpg_TopPaddingFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_PaddingTpg_LeftPaddingFld
            .Size = Me.MainTab_PaddingTpg_TopPaddingFld.Size
            .Left = Me.MainTab_PaddingTpg_TopPaddingFld.Left
            .Top = Me.MainTab_PaddingTpg_BottomPaddingFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With
        With MainTab_PaddingTpg_RightPaddingFld
            .Size = Me.MainTab_PaddingTpg_TopPaddingFld.Size
            .Left = Me.MainTab_PaddingTpg_TopPaddingFld.Left
            .Top = Me.MainTab_PaddingTpg_LeftPaddingFld.Bottom + Me.DpiContext.Scale(10)
            .PerformLayouting()
        End With


    End Sub

    ''' <summary>
    ''' Returns False at the first failure and True only when every check passes. The name check
    ''' runs first, then the fields on each remaining tab page in collection order. Later fields are
    ''' not checked once one fails.
    ''' </summary>
    Friend Function PerformValidation() As Boolean

        'Validation on general controls
        If ManageGlobalStyle AndAlso MainTab_GeneralTpg_NameFld.Value = String.Empty Then
            ' In Visual Basic, the = comparison with String.Empty treats Nothing as an empty
            ' string, so a name that is Nothing also fails here. This is the only check in the
            ' method that shows its own message box.
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.DataTableCellStyleEditor.ValidationMessage.EnterName@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        ' Only pages still in MainTab.TabPages are visited, so a removed General tab is skipped.
        ' Only each page's direct Controls are examined, which means a StylePropertyEditor placed
        ' inside a nested container would not be validated.
        For Each objTabPage As TabPage In Me.MainTab.TabPages
            For Each ctlControl As Object In objTabPage.Controls
                If TypeOf ctlControl Is StylePropertyEditor Then
                    ' Each field decides its own validity; this loop only stops on the first False
                    ' it gets back.
                    If Not (CType(ctlControl, StylePropertyEditor)).PerformValidation() Then Return False
                End If
            Next
        Next

        ' Reached when the name is present or not required and no field on the visited pages
        ' returned False. That includes the case where no StylePropertyEditor is found at all.
        Return True
    End Function

#End Region 'Public Methods

End Class
End Namespace
