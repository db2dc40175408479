' Holds the effective look of one data-table cell (font, text colour, number format, wrapping,
' alignment, background texture, four borders and four paddings) and converts it to and from CSS.
' Each setting is exposed as an EffectiveStyleProperty wrapper built from this instance and a name
' string, and each has a private field named m_ plus that string. FromCssStyle is the inbound
' path: it starts from an all-not-applicable style, seeds borders and paddings, then copies
' whatever the parsed CssStyle carries. GetCssStylePropertyCollection is the outbound path and
' emits a CSS property only for applicable settings; GetTextCssStylePropertyCollection emits the
' font and colour part alone.
Imports System.Drawing
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Styling.Model
Imports QuabeTor.Server.Web


Namespace Styling
''' <summary>
''' Every wrapper property below carries the EffectiveStyleProperty attribute; give a new setting
''' the same attribute, a wrapper getter and a matching m_ field so it is handled like the others.
''' </summary>
Friend Class EffectiveDataTableCellStyle
    Inherits EffectiveStyle

#Region " Properties "
    ''' <summary>
    ''' Each getter returns a new wrapper on every access, so no wrapper is cached on this object.
    ''' The wrapper receives only this instance and the string, which must stay equal to the
    ''' property name, also after a rename.
    ''' </summary>
    <EffectiveStyleProperty>
    Friend ReadOnly Property FontName As EffectiveStyleProperty(Of String)
        Get
            Return New EffectiveStyleProperty(Of String)(Me, "FontName")
        End Get
    End Property
    ''' <summary>
    ''' Held in points as a Byte. FromCssStyle converts pixel font sizes to points before storing,
    ''' and output writes the value back with FromPoints.
    ''' </summary>
    <EffectiveStyleProperty>
    Friend ReadOnly Property FontSize As EffectiveStyleProperty(Of Byte)
        Get
            Return New EffectiveStyleProperty(Of Byte)(Me, "FontSize")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property FontBold As EffectiveStyleProperty(Of Boolean)
        Get
            Return New EffectiveStyleProperty(Of Boolean)(Me, "FontBold")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property FontItalic As EffectiveStyleProperty(Of Boolean)
        Get
            Return New EffectiveStyleProperty(Of Boolean)(Me, "FontItalic")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property FontUnderlined As EffectiveStyleProperty(Of Boolean)
        Get
            Return New EffectiveStyleProperty(Of Boolean)(Me, "FontUnderlined")
        End Get
    End Property
    ''' <summary>
    ''' An applicable Color.Empty is still written as a colour property; only borders and background
    ''' treat an empty colour specially.
    ''' </summary>
    <EffectiveStyleProperty>
    Friend ReadOnly Property TextColor As EffectiveStyleProperty(Of Color)
        Get
            Return New EffectiveStyleProperty(Of Color)(Me, "TextColor")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property Format As EffectiveStyleProperty(Of String)
        Get
            Return New EffectiveStyleProperty(Of String)(Me, "Format")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property WrapText As EffectiveStyleProperty(Of Boolean)
        Get
            Return New EffectiveStyleProperty(Of Boolean)(Me, "WrapText")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property HorizontalContentAlignment As EffectiveStyleProperty(Of HorizontalContentAlignment)
        Get
            Return New EffectiveStyleProperty(Of HorizontalContentAlignment)(Me, "HorizontalContentAlignment")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property VerticalContentAlignment As EffectiveStyleProperty(Of VerticalContentAlignment)
        Get
            Return New EffectiveStyleProperty(Of VerticalContentAlignment)(Me, "VerticalContentAlignment")
        End Get
    End Property
    ''' <summary>
    ''' Has an effect only together with BackgroundColor: output needs both applicable and a
    ''' non-empty colour, otherwise no background is written.
    ''' </summary>
    <EffectiveStyleProperty>
    Friend ReadOnly Property BackgroundPattern As EffectiveStyleProperty(Of TexturePattern)
        Get
            Return New EffectiveStyleProperty(Of TexturePattern)(Me, "BackgroundPattern")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property BackgroundColor As EffectiveStyleProperty(Of Color)
        Get
            Return New EffectiveStyleProperty(Of Color)(Me, "BackgroundColor")
        End Get
    End Property
    ''' <summary>
    ''' An empty or not-applicable colour makes output write the top border style as none, whatever
    ''' TopBorderLineType holds; the other three sides follow the same rule.
    ''' </summary>
    <EffectiveStyleProperty>
    Friend ReadOnly Property TopBorderColor As EffectiveStyleProperty(Of Color)
        Get
            Return New EffectiveStyleProperty(Of Color)(Me, "TopBorderColor")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property TopBorderLineType As EffectiveStyleProperty(Of LineType)
        Get
            Return New EffectiveStyleProperty(Of LineType)(Me, "TopBorderLineType")
        End Get
    End Property
    ''' <summary>
    ''' Pixels, 0 to 255. FromCssStyle reads only pixel widths and caps larger ones at 255.
    ''' </summary>
    <EffectiveStyleProperty>
    Friend ReadOnly Property TopBorderWidth As EffectiveStyleProperty(Of Byte)
        Get
            Return New EffectiveStyleProperty(Of Byte)(Me, "TopBorderWidth")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property BottomBorderColor As EffectiveStyleProperty(Of Color)
        Get
            Return New EffectiveStyleProperty(Of Color)(Me, "BottomBorderColor")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property BottomBorderLineType As EffectiveStyleProperty(Of LineType)
        Get
            Return New EffectiveStyleProperty(Of LineType)(Me, "BottomBorderLineType")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property BottomBorderWidth As EffectiveStyleProperty(Of Byte)
        Get
            Return New EffectiveStyleProperty(Of Byte)(Me, "BottomBorderWidth")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property LeftBorderColor As EffectiveStyleProperty(Of Color)
        Get
            Return New EffectiveStyleProperty(Of Color)(Me, "LeftBorderColor")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property LeftBorderLineType As EffectiveStyleProperty(Of LineType)
        Get
            Return New EffectiveStyleProperty(Of LineType)(Me, "LeftBorderLineType")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property LeftBorderWidth As EffectiveStyleProperty(Of Byte)
        Get
            Return New EffectiveStyleProperty(Of Byte)(Me, "LeftBorderWidth")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property RightBorderColor As EffectiveStyleProperty(Of Color)
        Get
            Return New EffectiveStyleProperty(Of Color)(Me, "RightBorderColor")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property RightBorderLineType As EffectiveStyleProperty(Of LineType)
        Get
            Return New EffectiveStyleProperty(Of LineType)(Me, "RightBorderLineType")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property RightBorderWidth As EffectiveStyleProperty(Of Byte)
        Get
            Return New EffectiveStyleProperty(Of Byte)(Me, "RightBorderWidth")
        End Get
    End Property
    ''' <summary>
    ''' Pixels as a Byte. FromCssStyle seeds all four paddings to 0, so they are written even when
    ''' the CSS gives none.
    ''' </summary>
    <EffectiveStyleProperty>
    Friend ReadOnly Property TopPadding As EffectiveStyleProperty(Of Byte)
        Get
            Return New EffectiveStyleProperty(Of Byte)(Me, "TopPadding")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property BottomPadding As EffectiveStyleProperty(Of Byte)
        Get
            Return New EffectiveStyleProperty(Of Byte)(Me, "BottomPadding")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property LeftPadding As EffectiveStyleProperty(Of Byte)
        Get
            Return New EffectiveStyleProperty(Of Byte)(Me, "LeftPadding")
        End Get
    End Property
    <EffectiveStyleProperty>
    Friend ReadOnly Property RightPadding As EffectiveStyleProperty(Of Byte)
        Get
            Return New EffectiveStyleProperty(Of Byte)(Me, "RightPadding")
        End Get
    End Property
#End Region

#Region " Values "
    ''' <summary>
    ''' Each field is named m_ followed by the name string of its wrapper property; keep the two in
    ''' step when adding or renaming a setting.
    ''' </summary>
    Private m_FontName As String = String.Empty
    Private m_FontSize As Byte = 0
    Private m_FontBold As Boolean = False
    Private m_FontItalic As Boolean = False
    Private m_FontUnderlined As Boolean = False
    Private m_TextColor As Color = Color.Empty
    Private m_Format As String = String.Empty
    Private m_WrapText As Boolean = False
    ''' <summary>
    ''' The Data. prefix is needed because inside this class the bare name
    ''' HorizontalContentAlignment resolves to the property of that name, not to the enum type; the
    ''' same holds for the vertical alignment and the texture pattern.
    ''' </summary>
    Private m_HorizontalContentAlignment As HorizontalContentAlignment = Data.HorizontalContentAlignment.Left
    Private m_VerticalContentAlignment As VerticalContentAlignment = Data.VerticalContentAlignment.Top
    Private m_BackgroundPattern As TexturePattern = Data.TexturePattern.None
    Private m_BackgroundColor As Color = Color.Empty
    Private m_TopBorderColor As Color = Color.Empty
    Private m_TopBorderLineType As LineType = LineType.None
    Private m_TopBorderWidth As Byte = 0
    Private m_BottomBorderColor As Color = Color.Empty
    Private m_BottomBorderLineType As LineType = LineType.None
    Private m_BottomBorderWidth As Byte = 0
    Private m_LeftBorderColor As Color = Color.Empty
    Private m_LeftBorderLineType As LineType = LineType.None
    Private m_LeftBorderWidth As Byte = 0
    Private m_RightBorderColor As Color = Color.Empty
    Private m_RightBorderLineType As LineType = LineType.None
    Private m_RightBorderWidth As Byte = 0
    Private m_TopPadding As Byte = 0
    Private m_BottomPadding As Byte = 0
    Private m_LeftPadding As Byte = 0
    Private m_RightPadding As Byte = 0
#End Region

#Region " Methods "
    ''' <summary>
    ''' Builds a cell style from parsed CSS. Only font family, font size, colour, text and vertical
    ''' alignment, and per-side border colour, style, width and padding are read; everything else
    ''' stays not applicable.
    ''' </summary>
    Friend Shared Function FromCssStyle(ByVal pCssStyle As CssStyle) As EffectiveDataTableCellStyle
        Dim lRet As New EffectiveDataTableCellStyle()

        ' Clearing every setting first means anything the CSS does not carry, such as FontBold,
        ' WrapText, Format and both background settings, is left out of the generated CSS.
        lRet.SetAllPropertiesToNotApplicable()
        With lRet
            ' Seeds line types None and paddings 0 as applicable values. A cell whose CSS has no
            ' border or padding rules still writes border style none and padding 0 on every side.
            ' Widths are not seeded and stay not applicable unless given in pixels.
            .TopBorderLineType.SetValue(LineType.None)
            .BottomBorderLineType.SetValue(LineType.None)
            .LeftBorderLineType.SetValue(LineType.None)
            .RightBorderLineType.SetValue(LineType.None)
            .TopPadding.SetValue(0)
            .BottomPadding.SetValue(0)
            .LeftPadding.SetValue(0)
            .RightPadding.SetValue(0)
        End With

        ' pCssStyle must not be Nothing, since each check below reads a member of it. A CSS
        ' property that is Nothing leaves the matching setting as it was after seeding.
        With pCssStyle
            If pCssStyle.FontFamilyProperty IsNot Nothing Then lRet.FontName.SetValue(pCssStyle.FontFamilyProperty.Text)
            If pCssStyle.FontSizeProperty IsNot Nothing Then
                ' Pixels go through CssSupporter.ConvertPixelsToPoints, points are taken as they
                ' are, and any other length type sets nothing, so FontSize stays not applicable.
                Select Case pCssStyle.FontSizeProperty.Type
                    Case CssStyleLengthValueProperty.LengthType.Pixels
                        lRet.FontSize.SetValue(CssSupporter.ConvertPixelsToPoints(pCssStyle.FontSizeProperty.Value))

                    Case CssStyleLengthValueProperty.LengthType.Points
                        lRet.FontSize.SetValue(pCssStyle.FontSizeProperty.Value)
                End Select
            End If
            ' Colour and alignments are copied through the conversions on the CSS property
            ' objects, with no further checks here.
            If pCssStyle.ColorProperty IsNot Nothing Then lRet.TextColor.SetValue(pCssStyle.ColorProperty.Color)
            If pCssStyle.TextAlignProperty IsNot Nothing Then lRet.HorizontalContentAlignment.SetValue(pCssStyle.TextAlignProperty.ToHorizontalContentAlignment())
            If pCssStyle.VerticalAlignProperty IsNot Nothing Then lRet.VerticalContentAlignment.SetValue(pCssStyle.VerticalAlignProperty.ToVerticalContentAlignment())
            ' Colour and style of a side are read independently. A style with no colour still
            ' comes out as border style none, because output writes the real line type only when
            ' that side's colour is applicable and not empty.
            If pCssStyle.BorderTopColorProperty IsNot Nothing Then lRet.TopBorderColor.SetValue(pCssStyle.BorderTopColorProperty.Color())
            If pCssStyle.BorderTopStyleProperty IsNot Nothing Then lRet.TopBorderLineType.SetValue(pCssStyle.BorderTopStyleProperty.ToLineType())
            ' Only pixel border width and padding values are taken, capped at the Byte maximum.
            ' Output writes them back as pixels.
            If pCssStyle.BorderTopWidthProperty IsNot Nothing AndAlso pCssStyle.BorderTopWidthProperty.Type = CssStyleLengthValueProperty.LengthType.Pixels Then lRet.TopBorderWidth.SetValue(Math.Min(pCssStyle.BorderTopWidthProperty.Value, Byte.MaxValue))
            ' The bottom, left and right sides repeat the top-side rules: colour and style
            ' whenever present, width only in pixels and capped at 255.
            If pCssStyle.BorderBottomColorProperty IsNot Nothing Then lRet.BottomBorderColor.SetValue(pCssStyle.BorderBottomColorProperty.Color())
            If pCssStyle.BorderBottomStyleProperty IsNot Nothing Then lRet.BottomBorderLineType.SetValue(pCssStyle.BorderBottomStyleProperty.ToLineType())
            If pCssStyle.BorderBottomWidthProperty IsNot Nothing AndAlso pCssStyle.BorderBottomWidthProperty.Type = CssStyleLengthValueProperty.LengthType.Pixels Then lRet.BottomBorderWidth.SetValue(Math.Min(pCssStyle.BorderBottomWidthProperty.Value, Byte.MaxValue))
            If pCssStyle.BorderLeftColorProperty IsNot Nothing Then lRet.LeftBorderColor.SetValue(pCssStyle.BorderLeftColorProperty.Color())
            If pCssStyle.BorderLeftStyleProperty IsNot Nothing Then lRet.LeftBorderLineType.SetValue(pCssStyle.BorderLeftStyleProperty.ToLineType())
            If pCssStyle.BorderLeftWidthProperty IsNot Nothing AndAlso pCssStyle.BorderLeftWidthProperty.Type = CssStyleLengthValueProperty.LengthType.Pixels Then lRet.LeftBorderWidth.SetValue(Math.Min(pCssStyle.BorderLeftWidthProperty.Value, Byte.MaxValue))
            If pCssStyle.BorderRightColorProperty IsNot Nothing Then lRet.RightBorderColor.SetValue(pCssStyle.BorderRightColorProperty.Color())
            If pCssStyle.BorderRightStyleProperty IsNot Nothing Then lRet.RightBorderLineType.SetValue(pCssStyle.BorderRightStyleProperty.ToLineType())
            If pCssStyle.BorderRightWidthProperty IsNot Nothing AndAlso pCssStyle.BorderRightWidthProperty.Type = CssStyleLengthValueProperty.LengthType.Pixels Then lRet.RightBorderWidth.SetValue(Math.Min(pCssStyle.BorderRightWidthProperty.Value, Byte.MaxValue))
            ' A non-pixel padding, for example one in points, is skipped and the seeded 0 stays,
            ' so output writes 0 for that side. Example: padding-top 300px is stored as 255, while
            ' 4pt leaves 0.
            If pCssStyle.PaddingTopProperty IsNot Nothing AndAlso pCssStyle.PaddingTopProperty.Type = CssStyleLengthValueProperty.LengthType.Pixels Then lRet.TopPadding.SetValue(Math.Min(pCssStyle.PaddingTopProperty.Value, Byte.MaxValue))
            If pCssStyle.PaddingBottomProperty IsNot Nothing AndAlso pCssStyle.PaddingBottomProperty.Type = CssStyleLengthValueProperty.LengthType.Pixels Then lRet.BottomPadding.SetValue(Math.Min(pCssStyle.PaddingBottomProperty.Value, Byte.MaxValue))
            If pCssStyle.PaddingLeftProperty IsNot Nothing AndAlso pCssStyle.PaddingLeftProperty.Type = CssStyleLengthValueProperty.LengthType.Pixels Then lRet.LeftPadding.SetValue(Math.Min(pCssStyle.PaddingLeftProperty.Value, Byte.MaxValue))
            If pCssStyle.PaddingRightProperty IsNot Nothing AndAlso pCssStyle.PaddingRightProperty.Type = CssStyleLengthValueProperty.LengthType.Pixels Then lRet.RightPadding.SetValue(Math.Min(pCssStyle.PaddingRightProperty.Value, Byte.MaxValue))
        End With

        ' The result always has applicable line types and paddings on all four sides, whatever the
        ' input held.
        Return lRet
    End Function

    ''' <summary>
    ''' Builds the full cell CSS, writing each setting only when it is set. WrapText and Format are
    ''' never written.
    ''' </summary>
    Friend Overrides Function GetCssStylePropertyCollection() As CssStylePropertyCollection
        ' Properties are added in a fixed order: font, text colour, background, alignment,
        ' padding, then width, colour and style for the top, bottom, left and right sides.
        Dim lCssStyleProperties As New List(Of CssStyleProperty)

        If FontName.IsApplicable Then lCssStyleProperties.Add(CssStyleFontFamilyProperty.FromFontFamilyName(FontName.Value))
        If FontSize.IsApplicable Then lCssStyleProperties.Add(CssStyleFontSizeProperty.FromPoints(FontSize.Value))
        ' An applicable False still writes normal weight explicitly rather than leaving weight
        ' unset; only a not-applicable setting writes nothing. Italic and underline follow the
        ' same rule.
        If FontBold.IsApplicable Then
            If FontBold.Value Then
                lCssStyleProperties.Add(CssStyleFontWeightProperty.FromBold())
            Else
                lCssStyleProperties.Add(CssStyleFontWeightProperty.FromNormal())
            End If
        End If
        If FontItalic.IsApplicable Then
            If FontItalic.Value Then
                lCssStyleProperties.Add(CssStyleFontStyleProperty.FromItalic())
            Else
                lCssStyleProperties.Add(CssStyleFontStyleProperty.FromNormal())
            End If
        End If
        If FontUnderlined.IsApplicable Then
            If FontUnderlined.Value Then
                lCssStyleProperties.Add(CssStyleTextDecorationProperty.FromUnderline())
            Else
                lCssStyleProperties.Add(CssStyleTextDecorationProperty.FromNone())
            End If
        End If
        If TextColor.IsApplicable Then lCssStyleProperties.Add(CssStyleColorProperty.FromColor(TextColor.Value))
        ' A background needs both settings applicable and a non-empty colour. Solid becomes a
        ' plain background colour, and the four stripe patterns become a striped background.
        If BackgroundPattern.IsApplicable AndAlso BackgroundColor.IsApplicable Then
            If Not BackgroundColor.Value.IsEmpty Then
                Select Case BackgroundPattern.Value
                    Case Data.TexturePattern.Solid
                        lCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(BackgroundColor.Value))
                    Case Data.TexturePattern.HorizontalStripes
                        ' The stripe patterns differ only in the second argument: 0 horizontal, 90
                        ' vertical, 135 diagonal upward and 45 diagonal downward, all with the
                        ' same last argument 2. TexturePattern.None, or any pattern not listed,
                        ' writes no background.
                        lCssStyleProperties.Add(CssStyleBackgroundProperty.FromStripes(BackgroundColor.Value, 0, 2))
                    Case Data.TexturePattern.VerticalStripes
                        lCssStyleProperties.Add(CssStyleBackgroundProperty.FromStripes(BackgroundColor.Value, 90, 2))
                    Case Data.TexturePattern.DiagonalUpwardStripes
                        lCssStyleProperties.Add(CssStyleBackgroundProperty.FromStripes(BackgroundColor.Value, 135, 2))
                    Case Data.TexturePattern.DiagonalDownwardStripes
                        lCssStyleProperties.Add(CssStyleBackgroundProperty.FromStripes(BackgroundColor.Value, 45, 2))
                End Select
            End If
        End If

        ' Alignment is written whenever applicable, including the Left and Top field defaults.
        If HorizontalContentAlignment.IsApplicable Then lCssStyleProperties.Add(CssStyleTextAlignProperty.FromHorizontalContentAlignment(HorizontalContentAlignment.Value))
        If VerticalContentAlignment.IsApplicable Then lCssStyleProperties.Add(CssStyleVerticalAlignProperty.FromVerticalContentAlignment(VerticalContentAlignment.Value))

        ' Written as pixels, matching the pixel-only reading in FromCssStyle, so a pixel padding
        ' of at most 255 comes back with the same number.
        If TopPadding.IsApplicable Then lCssStyleProperties.Add(CssStylePaddingTopProperty.FromPixels(TopPadding.Value))
        If BottomPadding.IsApplicable Then lCssStyleProperties.Add(CssStylePaddingBottomProperty.FromPixels(BottomPadding.Value))
        If LeftPadding.IsApplicable Then lCssStyleProperties.Add(CssStylePaddingLeftProperty.FromPixels(LeftPadding.Value))
        If RightPadding.IsApplicable Then lCssStyleProperties.Add(CssStylePaddingRightProperty.FromPixels(RightPadding.Value))

        ' Width and colour are written whenever applicable, even when the style ends up none.
        If TopBorderWidth.IsApplicable Then lCssStyleProperties.Add(CssStyleBorderTopWidthProperty.FromPixels(TopBorderWidth.Value))
        If TopBorderColor.IsApplicable Then lCssStyleProperties.Add(CssStyleBorderTopColorProperty.FromColor(TopBorderColor.Value))
        If TopBorderLineType.IsApplicable Then
            ' Example: TopBorderLineType holding a visible line type while TopBorderColor is
            ' Color.Empty or not applicable gives border-top-style none; with a real colour set,
            ' the stored line type is written instead.
            If TopBorderColor.IsApplicable AndAlso Not TopBorderColor.Value.IsEmpty Then
                lCssStyleProperties.Add(CssStyleBorderTopStyleProperty.FromLineType(TopBorderLineType.Value))
            Else
                lCssStyleProperties.Add(CssStyleBorderTopStyleProperty.FromLineType(LineType.None))
            End If
        End If

        ' Same rule as the top side: width and colour as they stand, and the style forced to none
        ' unless the bottom colour is applicable and non-empty.
        If BottomBorderWidth.IsApplicable Then lCssStyleProperties.Add(CssStyleBorderBottomWidthProperty.FromPixels(BottomBorderWidth.Value))
        If BottomBorderColor.IsApplicable Then lCssStyleProperties.Add(CssStyleBorderBottomColorProperty.FromColor(BottomBorderColor.Value))
        If BottomBorderLineType.IsApplicable Then
            If BottomBorderColor.IsApplicable AndAlso Not BottomBorderColor.Value.IsEmpty Then
                lCssStyleProperties.Add(CssStyleBorderBottomStyleProperty.FromLineType(BottomBorderLineType.Value))
            Else
                lCssStyleProperties.Add(CssStyleBorderBottomStyleProperty.FromLineType(LineType.None))
            End If
        End If

        ' Left side, same rule as top and bottom.
        If LeftBorderWidth.IsApplicable Then lCssStyleProperties.Add(CssStyleBorderLeftWidthProperty.FromPixels(LeftBorderWidth.Value))
        If LeftBorderColor.IsApplicable Then lCssStyleProperties.Add(CssStyleBorderLeftColorProperty.FromColor(LeftBorderColor.Value))
        If LeftBorderLineType.IsApplicable Then
            If LeftBorderColor.IsApplicable AndAlso Not LeftBorderColor.Value.IsEmpty Then
                lCssStyleProperties.Add(CssStyleBorderLeftStyleProperty.FromLineType(LeftBorderLineType.Value))
            Else
                lCssStyleProperties.Add(CssStyleBorderLeftStyleProperty.FromLineType(LineType.None))
            End If
        End If

        ' Right side, same rule; it is the last group, so it ends the output order.
        If RightBorderWidth.IsApplicable Then lCssStyleProperties.Add(CssStyleBorderRightWidthProperty.FromPixels(RightBorderWidth.Value))
        If RightBorderColor.IsApplicable Then lCssStyleProperties.Add(CssStyleBorderRightColorProperty.FromColor(RightBorderColor.Value))
        If RightBorderLineType.IsApplicable Then
            If RightBorderColor.IsApplicable AndAlso Not RightBorderColor.Value.IsEmpty Then
                lCssStyleProperties.Add(CssStyleBorderRightStyleProperty.FromLineType(RightBorderLineType.Value))
            Else
                lCssStyleProperties.Add(CssStyleBorderRightStyleProperty.FromLineType(LineType.None))
            End If
        End If

        ' The list is handed over as an array; an all-not-applicable style yields an empty
        ' collection.
        Return New CssStylePropertyCollection(lCssStyleProperties.ToArray())
    End Function

    ''' <summary>
    ''' Text-only subset: font name, size, bold, italic, underline and colour, matching the first
    ''' part of GetCssStylePropertyCollection; keep the two in step. Alignment, background, padding
    ''' and borders are left out.
    ''' </summary>
    Friend Function GetTextCssStylePropertyCollection() As CssStylePropertyCollection
        ' Starts from an empty list, so a style whose font and colour settings are all not
        ' applicable yields an empty collection.
        Dim lCssStyleProperties As New List(Of CssStyleProperty)

        If FontName.IsApplicable Then lCssStyleProperties.Add(CssStyleFontFamilyProperty.FromFontFamilyName(FontName.Value))
        If FontSize.IsApplicable Then lCssStyleProperties.Add(CssStyleFontSizeProperty.FromPoints(FontSize.Value))
        If FontBold.IsApplicable Then
            If FontBold.Value Then
                lCssStyleProperties.Add(CssStyleFontWeightProperty.FromBold())
            Else
                lCssStyleProperties.Add(CssStyleFontWeightProperty.FromNormal())
            End If
        End If
        If FontItalic.IsApplicable Then
            If FontItalic.Value Then
                lCssStyleProperties.Add(CssStyleFontStyleProperty.FromItalic())
            Else
                lCssStyleProperties.Add(CssStyleFontStyleProperty.FromNormal())
            End If
        End If
        If FontUnderlined.IsApplicable Then
            If FontUnderlined.Value Then
                lCssStyleProperties.Add(CssStyleTextDecorationProperty.FromUnderline())
            Else
                lCssStyleProperties.Add(CssStyleTextDecorationProperty.FromNone())
            End If
        End If
        If TextColor.IsApplicable Then lCssStyleProperties.Add(CssStyleColorProperty.FromColor(TextColor.Value))

        Return New CssStylePropertyCollection(lCssStyleProperties.ToArray())
    End Function
#End Region

End Class
End Namespace
