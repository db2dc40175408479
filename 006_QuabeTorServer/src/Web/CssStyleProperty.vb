' Builds CSS property declarations of the form "name:value;" from typed values such as lengths,
' colours, integers and fixed keywords. Each property is a small immutable object. A subclass
' fixes the CSS property name, and a shared factory method picks the value and unit.
' CssStyleProperty.ToCssDeclaration joins the overridden Name with the value that the subclass
' writes through ToCssValue. Length values are formatted by one Select Case on the unit kind, and
' colours by one shared RGB formatter that other properties reuse. Numbers are always written with
' the invariant culture, so the CSS does not depend on the server's locale.
Imports System.Drawing
Imports System.Globalization
Imports QuabeTor.Server.Data

Namespace Web
    ''' <summary>
    ''' Root of the hierarchy: subclasses supply the property name and the value text, and this
    ''' class only joins them into one declaration.
    ''' </summary>
    Friend MustInherit Class CssStyleProperty

#Region "Properties"
        ''' <summary>
        ''' Subclasses implement this as an auto-property with an initializer, and that initializer
        ''' runs after the base constructor. Reading Name from any base constructor would therefore
        ''' see Nothing.
        ''' </summary>
        Friend MustOverride ReadOnly Property Name As String
        Protected Sub New()

        End Sub

#End Region


#Region "Extensions"
        ''' <summary>
        ''' Puts no space or escaping between the parts, so a width of 10 pixels gives
        ''' "width:10px;". Callers append several declarations one after another to build an inline
        ''' style string.
        ''' </summary>
        Friend Function ToCssDeclaration() As String
            Return $"{Me.Name}:{Me.ToCssValue()};"
        End Function

#End Region


#Region "CSS Generation"
        ''' <summary>
        ''' Returns only the value part without the trailing semicolon, so it can also be embedded
        ''' inside other values, as the stripe gradient does.
        ''' </summary>
        Friend MustOverride Function ToCssValue() As String
#End Region

    End Class
    ''' <summary>
    ''' Base for properties whose value is a ready-made CSS string, either a fixed keyword chosen by
    ''' a factory or text passed through as given.
    ''' </summary>
    Friend MustInherit Class CssStyleTextValueProperty
        Inherits CssStyleProperty
#Region "Properties"
        ''' <summary>
        ''' The String.Empty initializer is always replaced in the constructor, so Text holds
        ''' exactly what the factory passed, including Nothing.
        ''' </summary>
        Friend ReadOnly Property Text As String = String.Empty

#End Region

#Region "Instantiation"

        Protected Sub New(pText As String)
            Me.Text = pText
        End Sub

#End Region

#Region "CSS Generation"
        ''' <summary>
        ''' The text is written unchanged, with no quoting or validation.
        ''' </summary>
        Friend Overrides Function ToCssValue() As String
            Return Me.Text
        End Function

#End Region
    End Class
    ''' <summary>
    ''' Holds an integer value but does not override ToCssValue, so each concrete subclass must
    ''' format the value itself.
    ''' </summary>
    Friend MustInherit Class CssStyleInt32ValueProperty
        Inherits CssStyleProperty

#Region "Properties"
        ''' <summary>
        ''' The Int32.MinValue initializer is always overwritten by the constructor argument.
        ''' </summary>
        Friend ReadOnly Property Value As Int32 = Int32.MinValue

#End Region

#Region "Instantiation"

        Protected Sub New(pValue As Int32)
            Me.Value = pValue
        End Sub

#End Region

    End Class
    ''' <summary>
    ''' Length-typed properties: a numeric value held by the base class, plus a unit kind that
    ''' decides both the suffix and whether the number is written at all.
    ''' </summary>
    Friend MustInherit Class CssStyleLengthValueProperty
        Inherits CssStyleDoubleValueProperty
#Region "Inner Types"
        ''' <summary>
        ''' Six members carry a numeric amount with a unit suffix. Auto and MinimumContent are
        ''' keywords that ignore the numeric value entirely.
        ''' </summary>
        Friend Enum LengthType As Byte
            [Pixels]
            [Points]
            [Percentage]
            [Centimeters]
            [ViewPortWidthPercentage]
            [ViewPortHeightPercentage]
            [MinimumContent]
            [Auto]
        End Enum

#End Region

#Region "Properties"
        ''' <summary>
        ''' Always set by the constructor; the Pixels initializer never survives construction.
        ''' </summary>
        Friend ReadOnly Property Type As LengthType = CssStyleLengthValueProperty.LengthType.[Pixels]

#End Region

#Region "Instantiation"
        Friend Sub New(pValue As Double, pType As LengthType)
            MyBase.New(pValue)
            Me.Type = pType
        End Sub

#End Region

#Region "CSS Generation"
        ''' <summary>
        ''' Formats the number with the invariant culture and appends the unit, so 12.5 with Points
        ''' gives "12.5pt" on any locale. For Auto and MinimumContent the value is never read, so
        ''' the Double.MinValue placeholder passed by the FromAuto factories never reaches the
        ''' output.
        ''' </summary>
        Friend Overrides Function ToCssValue() As String
            Select Case Me.Type
                Case CssStyleLengthValueProperty.LengthType.[Pixels]
                    Return $"{Me.Value.ToString(CultureInfo.InvariantCulture)}px"
                Case CssStyleLengthValueProperty.LengthType.[Points]
                    Return $"{Me.Value.ToString(CultureInfo.InvariantCulture)}pt"
                Case CssStyleLengthValueProperty.LengthType.[Percentage]
                    Return $"{Me.Value.ToString(CultureInfo.InvariantCulture)}%"
                Case CssStyleLengthValueProperty.LengthType.[Centimeters]
                    Return $"{Me.Value.ToString(CultureInfo.InvariantCulture)}cm"
                Case CssStyleLengthValueProperty.LengthType.[ViewPortWidthPercentage]
                    Return $"{Me.Value.ToString(CultureInfo.InvariantCulture)}vw"
                Case CssStyleLengthValueProperty.LengthType.[ViewPortHeightPercentage]
                    Return $"{Me.Value.ToString(CultureInfo.InvariantCulture)}vh"
                Case CssStyleLengthValueProperty.LengthType.[Auto]
                    Return "auto"
                Case CssStyleLengthValueProperty.LengthType.[MinimumContent]
                    Return "min-content"
                ' Every declared member has its own case above, so only a value cast into the enum
                ' from outside its defined range reaches this branch.
                Case Else
                    Throw New Exception($"The length type '{Me.Type.ToString()}' is not supported.")
            End Select
        End Function

#End Region
    End Class
    ''' <summary>
    ''' Colour-valued properties. The stored Color is written as an rgb() triple by the shared
    ''' formatter below.
    ''' </summary>
    Friend MustInherit Class CssStyleColorValueProperty
        Inherits CssStyleProperty
#Region "Properties"
        Friend ReadOnly Property Color As Color = Color.Empty

#End Region

#Region "Instantiation"
        Protected Sub New(pColor As Color)
            Me.Color = pColor
        End Sub

#End Region

#Region "CSS Generation"
        Friend Overrides Function ToCssValue() As String
            Return CssStyleColorValueProperty.ToCssValue(Me.Color)
        End Function

        ''' <summary>
        ''' Writes only the red, green and blue bytes, so any alpha is not part of the output. For
        ''' example, Color.FromArgb(255, 51, 102, 153) gives "rgb(51,102,153)", and Color.Empty
        ''' gives "rgb(0,0,0)".
        ''' </summary>
        Friend Overloads Shared Function ToCssValue(pColor As Color) As String
            Return $"rgb({pColor.R.ToString(CultureInfo.InvariantCulture)},{pColor.G.ToString(CultureInfo.InvariantCulture)},{pColor.B.ToString(CultureInfo.InvariantCulture)})"
        End Function

#End Region
    End Class
    ''' <summary>
    ''' The CSS "color" property. Instances are created through FromArgb or FromColor.
    ''' </summary>
    Friend Class CssStyleColorProperty
        Inherits CssStyleColorValueProperty
#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "color"

#End Region
#Region "Instantiation"

        Protected Sub New(pColor As Color)
            MyBase.New(pColor)
        End Sub

        ''' <summary>
        ''' Interprets the integer as packed ARGB through Color.FromArgb. Because alpha is dropped
        ''' when formatting, &amp;H80FF0000 and &amp;HFFFF0000 both produce "rgb(255,0,0)".
        ''' </summary>
        Friend Shared Function FromArgb(pArgb As Int32) As CssStyleColorProperty
            Return CssStyleColorProperty.FromColor(Color.FromArgb(pArgb))
        End Function

        Friend Shared Function FromColor(pColor As Color) As CssStyleColorProperty
            Return New CssStyleColorProperty(pColor)
        End Function

#End Region
    End Class
    ''' <summary>
    ''' The CSS "display" property, limited to the six keywords offered by the factories because the
    ''' constructor is private.
    ''' </summary>
    Friend Class CssStyleDisplayProperty
        Inherits CssStyleTextValueProperty
#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "display"
#End Region

#Region "Instantiation"

        ''' <summary>
        ''' Private, so no arbitrary display text can be created from outside this class.
        ''' </summary>
        Private Sub New(pText As String)
            MyBase.New(pText)
        End Sub

        Friend Shared Function FromNone() As CssStyleDisplayProperty
            Return New CssStyleDisplayProperty("none")
        End Function
        Friend Shared Function FromInline() As CssStyleDisplayProperty
            Return New CssStyleDisplayProperty("inline")
        End Function
        Friend Shared Function FromBlock() As CssStyleDisplayProperty
            Return New CssStyleDisplayProperty("block")
        End Function
        Friend Shared Function FromInlineBlock() As CssStyleDisplayProperty
            Return New CssStyleDisplayProperty("inline-block")
        End Function
        Friend Shared Function FromFlex() As CssStyleDisplayProperty
            Return New CssStyleDisplayProperty("flex")
        End Function
        Friend Shared Function FromInlineFlex() As CssStyleDisplayProperty
            Return New CssStyleDisplayProperty("inline-flex")
        End Function
#End Region
    End Class
    ''' <summary>
    ''' The CSS "flex-shrink" property, written as a plain integer with no unit.
    ''' </summary>
    Friend Class CssStyleFlexShrinkProperty
        Inherits CssStyleInt32ValueProperty


#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "flex-shrink"
#End Region
#Region "Instantiation"

        Protected Sub New(pValue As Integer)
            MyBase.New(pValue)
        End Sub

        ''' <summary>
        ''' Zero means the item does not shrink, giving "flex-shrink:0;".
        ''' </summary>
        Friend Shared Function FromNone() As CssStyleFlexShrinkProperty
            Return New CssStyleFlexShrinkProperty(0)
        End Function
        Friend Shared Function FromValue(pValue As Integer) As CssStyleFlexShrinkProperty
            Return New CssStyleFlexShrinkProperty(pValue)
        End Function

        ''' <summary>
        ''' Formats the integer with the invariant culture, so -3 becomes "-3" with an ASCII minus
        ''' sign on any locale.
        ''' </summary>
        Friend Overrides Function ToCssValue() As String
            Return Me.Value.ToString(CultureInfo.InvariantCulture)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' The CSS "flex-grow" property, formatted the same way as flex-shrink.
    ''' </summary>
    Friend Class CssStyleFlexGrowProperty
        Inherits CssStyleInt32ValueProperty

#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "flex-grow"

#End Region

#Region "Instantiation"
        Protected Sub New(pValue As Integer)
            MyBase.New(pValue)
        End Sub
        ''' <summary>
        ''' Zero means the item takes no share of the free space, giving "flex-grow:0;".
        ''' </summary>
        Friend Shared Function FromNone() As CssStyleFlexGrowProperty
            Return New CssStyleFlexGrowProperty(0)
        End Function

        Friend Shared Function FromValue(pValue As Integer) As CssStyleFlexGrowProperty
            Return New CssStyleFlexGrowProperty(pValue)
        End Function

        Friend Overrides Function ToCssValue() As String
            Return Me.Value.ToString(CultureInfo.InvariantCulture)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' The CSS "background" shorthand, with the value text assembled by the factory below.
    ''' </summary>
    Friend Class CssStyleBackgroundProperty
        Inherits CssStyleTextValueProperty


#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "background"
#End Region
#Region "Instantiation"

        Protected Sub New(pValue As String)
            MyBase.New(pValue)
        End Sub


        ''' <summary>
        ''' Builds a repeating striped gradient: the colour runs from 0 to the stripe width, and
        ''' white runs from there to twice the width. With red, an angle of 45 and a width of 10,
        ''' the value is "repeating-linear-gradient(45deg,rgb(255,0,0), rgb(255,0,0) 10px,
        ''' rgb(255,255,255) 10px, rgb(255,255,255) 20px)". Repeating the same stop at 10px gives
        ''' sharp edges instead of a blend.
        ''' </summary>
        Friend Shared Function FromStripes(pColor As Color, pAngle As Int16, pStripeWidth As Byte) As CssStyleBackgroundProperty
            Dim tColorText As String = CssStyleColorValueProperty.ToCssValue(pColor)
            Dim tColorWhiteText As String = CssStyleColorValueProperty.ToCssValue(Color.White)
            ' Width properties are used here only to format pixel lengths; their "width" name is
            ' never emitted.
            Dim tWidthHalfText As String = CssStyleWidthProperty.FromPixels(pStripeWidth).ToCssValue()
            ' Byte times an Integer literal is evaluated as Integer, so a width of 200 gives 400px
            ' with no Byte overflow.
            Dim tWidthText As String = CssStyleWidthProperty.FromPixels(pStripeWidth * 2).ToCssValue()
            Return New CssStyleBackgroundProperty($"repeating-linear-gradient({pAngle.ToString(CultureInfo.InvariantCulture)}deg,{tColorText}, {tColorText} {tWidthHalfText}, {tColorWhiteText} {tWidthHalfText}, {tColorWhiteText} {tWidthText})")
        End Function


#End Region
    End Class

    ''' <summary>
    ''' The CSS "flex-direction" property, limited to row and column by the private constructor.
    ''' </summary>
    Friend Class CssStyleFlexDirectionProperty
        Inherits CssStyleTextValueProperty


#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "flex-direction"
#End Region

#Region "Instantiation"

        Private Sub New(pText As String)
            MyBase.New(pText)
        End Sub

        Friend Shared Function FromRow() As CssStyleFlexDirectionProperty
            Return New CssStyleFlexDirectionProperty("row")
        End Function

        Friend Shared Function FromColumn() As CssStyleFlexDirectionProperty
            Return New CssStyleFlexDirectionProperty("column")
        End Function

#End Region
    End Class

    ''' <summary>
    ''' The CSS "font-size" property. The factories take whole numbers, which widen to Double in the
    ''' base class.
    ''' </summary>
    Friend Class CssStyleFontSizeProperty
        Inherits CssStyleLengthValueProperty

#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "font-size"
#End Region

#Region "Instantiation"
        Protected Sub New(pValue As Int32, pType As LengthType)
            MyBase.New(pValue, pType)
        End Sub
        ''' <summary>
        ''' Uses the Pixels unit, so 14 is written as "14px".
        ''' </summary>
        Friend Shared Function FromPixels(pPoints As Int32) As CssStyleFontSizeProperty
            Return New CssStyleFontSizeProperty(pPoints, CssStyleLengthValueProperty.LengthType.[Pixels])
        End Function

        Friend Shared Function FromPoints(pPoints As Int32) As CssStyleFontSizeProperty
            Return New CssStyleFontSizeProperty(pPoints, CssStyleLengthValueProperty.LengthType.[Points])
        End Function

#End Region
    End Class

    ''' <summary>
    ''' The CSS "padding-bottom" property, with pixel values only.
    ''' </summary>
    Friend Class CssStylePaddingBottomProperty
        Inherits CssStyleLengthValueProperty


#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "padding-bottom"
#End Region
#Region "Instantiation"

        Protected Sub New(pValue As Int32, pLength As LengthType)
            MyBase.New(pValue, pLength)
        End Sub


        Friend Shared Function FromPixels(pPixels As Int32) As CssStylePaddingBottomProperty
            Return New CssStylePaddingBottomProperty(pPixels, CssStyleLengthValueProperty.LengthType.[Pixels])
        End Function
#End Region

    End Class

    ''' <summary>
    ''' The CSS "padding-right" property, with pixel values only.
    ''' </summary>
    Friend Class CssStylePaddingRightProperty
        Inherits CssStyleLengthValueProperty


#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "padding-right"
#End Region
#Region "Instantiation"
        Protected Sub New(pValue As Int32, pLength As LengthType)
            MyBase.New(pValue, pLength)
        End Sub

        Friend Shared Function FromPixels(pPixels As Int32) As CssStylePaddingRightProperty
            Return New CssStylePaddingRightProperty(pPixels, CssStyleLengthValueProperty.LengthType.[Pixels])
        End Function
#End Region

    End Class
    ''' <summary>
    ''' The CSS "padding-left" property, with pixel values only.
    ''' </summary>
    Friend Class CssStylePaddingLeftProperty
        Inherits CssStyleLengthValueProperty


#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "padding-left"
#End Region

#Region "Factory Methods"
        Protected Sub New(pValue As Int32, pType As LengthType)
            MyBase.New(pValue, pType)
        End Sub
        Friend Shared Function FromPixels(pPixels As Int32) As CssStylePaddingLeftProperty
            Return New CssStylePaddingLeftProperty(pPixels, CssStyleLengthValueProperty.LengthType.[Pixels])
        End Function

#End Region
    End Class
    ''' <summary>
    ''' The CSS "height" property. It accepts fractional values, and its viewport variant is based
    ''' on the viewport height.
    ''' </summary>
    Friend Class CssStyleHeightProperty
        Inherits CssStyleLengthValueProperty

#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "height"
#End Region

#Region "Instantiation"
        Protected Sub New(pValue As Double, pType As LengthType)
            MyBase.New(pValue, pType)
        End Sub
        Friend Shared Function FromPixels(pPixels As Double) As CssStyleHeightProperty
            Return New CssStyleHeightProperty(pPixels, CssStyleLengthValueProperty.LengthType.[Pixels])
        End Function

        Friend Shared Function FromPoints(pPoints As Double) As CssStyleHeightProperty
            Return New CssStyleHeightProperty(pPoints, CssStyleLengthValueProperty.LengthType.[Points])
        End Function

        Friend Shared Function FromPercentage(pPercentage As Double) As CssStyleHeightProperty
            Return New CssStyleHeightProperty(pPercentage, CssStyleLengthValueProperty.LengthType.[Percentage])
        End Function

        Friend Shared Function FromCentimeters(pCentimeters As Double) As CssStyleHeightProperty
            Return New CssStyleHeightProperty(pCentimeters, CssStyleLengthValueProperty.LengthType.[Centimeters])
        End Function

        ''' <summary>
        ''' Uses the vh unit, so 50 becomes "50vh".
        ''' </summary>
        Friend Shared Function FromViewPointPercentage(pPercentage As Double) As CssStyleHeightProperty
            Return New CssStyleHeightProperty(pPercentage, CssStyleLengthValueProperty.LengthType.ViewPortHeightPercentage)
        End Function

        ''' <summary>
        ''' Double.MinValue only fills the value slot; the Auto branch of ToCssValue writes "auto"
        ''' without reading it.
        ''' </summary>
        Friend Shared Function FromAuto() As CssStyleHeightProperty
            Return New CssStyleHeightProperty(Double.MinValue, CssStyleLengthValueProperty.LengthType.[Auto])
        End Function


#End Region
    End Class
    ''' <summary>
    ''' The CSS "flex-basis" property, taking whole numbers in pixels, points or percent, or auto.
    ''' </summary>
    Friend Class CssStyleFlexBasisProperty
        Inherits CssStyleLengthValueProperty


#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "flex-basis"
#End Region

#Region "Instantiation"
        Protected Sub New(pValue As Int32, pLength As LengthType)
            MyBase.New(pValue, pLength)
        End Sub
        ''' <summary>
        ''' Delegates to FromPixels(0), so the output is "flex-basis:0px;" rather than a bare 0.
        ''' </summary>
        Friend Shared Function FromZero() As CssStyleFlexBasisProperty
            Return CssStyleFlexBasisProperty.FromPixels(0)
        End Function
        Friend Shared Function FromPixels(pPixels As Int32) As CssStyleFlexBasisProperty
            Return New CssStyleFlexBasisProperty(pPixels, CssStyleLengthValueProperty.LengthType.[Pixels])
        End Function

        Friend Shared Function FromPoints(pPoints As Int32) As CssStyleFlexBasisProperty
            Return New CssStyleFlexBasisProperty(pPoints, CssStyleLengthValueProperty.LengthType.[Points])
        End Function

        Friend Shared Function FromPercentage(pPercentage As Int32) As CssStyleFlexBasisProperty
            Return New CssStyleFlexBasisProperty(pPercentage, CssStyleLengthValueProperty.LengthType.[Percentage])
        End Function

        ''' <summary>
        ''' Int32.MinValue widens to Double and is ignored, because Auto writes only the keyword.
        ''' </summary>
        Friend Shared Function FromAuto() As CssStyleFlexBasisProperty
            Return New CssStyleFlexBasisProperty(Int32.MinValue, CssStyleLengthValueProperty.LengthType.[Auto])
        End Function


#End Region
    End Class
    ''' <summary>
    ''' The CSS "min-width" property, which also accepts the min-content keyword.
    ''' </summary>
    Friend Class CssStyleMinWidthProperty
        Inherits CssStyleLengthValueProperty

#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "min-width"
#End Region
#Region "Instantiation"
        Protected Sub New(pValue As Double, pLength As LengthType)
            MyBase.New(pValue, pLength)
        End Sub
        Friend Shared Function FromPixels(pPixels As Double) As CssStyleMinWidthProperty
            Return New CssStyleMinWidthProperty(pPixels, CssStyleLengthValueProperty.LengthType.[Pixels])
        End Function

        Friend Shared Function FromPoints(pPoints As Double) As CssStyleMinWidthProperty
            Return New CssStyleMinWidthProperty(pPoints, CssStyleLengthValueProperty.LengthType.[Points])
        End Function

        Friend Shared Function FromPercentage(pPercentage As Double) As CssStyleMinWidthProperty
            Return New CssStyleMinWidthProperty(pPercentage, CssStyleLengthValueProperty.LengthType.[Percentage])
        End Function

        Friend Shared Function FromAuto() As CssStyleMinWidthProperty
            Return New CssStyleMinWidthProperty(Double.MinValue, CssStyleLengthValueProperty.LengthType.[Auto])
        End Function

        ''' <summary>
        ''' Writes "min-content"; the Double.MinValue argument is never formatted.
        ''' </summary>
        Friend Shared Function FromMinimumContent() As CssStyleMinWidthProperty
            Return New CssStyleMinWidthProperty(Double.MinValue, CssStyleLengthValueProperty.LengthType.[MinimumContent])
        End Function


#End Region
    End Class
    ''' <summary>
    ''' The CSS "width" property. It is also used by the stripe background to format pixel lengths.
    ''' </summary>
    Friend Class CssStyleWidthProperty
        Inherits CssStyleLengthValueProperty

#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "width"
#End Region

#Region "Instantiation"
        Protected Sub New(pValue As Double, pLength As LengthType)
            MyBase.New(pValue, pLength)
        End Sub
        Friend Shared Function FromPixels(pPixels As Double) As CssStyleWidthProperty
            Return New CssStyleWidthProperty(pPixels, CssStyleLengthValueProperty.LengthType.Pixels)
        End Function

        Friend Shared Function FromPoints(pPoints As Double) As CssStyleWidthProperty
            Return New CssStyleWidthProperty(pPoints, CssStyleLengthValueProperty.LengthType.[Points])
        End Function

        Friend Shared Function FromPercentage(pPercentage As Double) As CssStyleWidthProperty
            Return New CssStyleWidthProperty(pPercentage, CssStyleLengthValueProperty.LengthType.[Percentage])
        End Function

        Friend Shared Function FromCentimeters(pCentimeters As Double) As CssStyleWidthProperty
            Return New CssStyleWidthProperty(pCentimeters, CssStyleLengthValueProperty.LengthType.[Centimeters])
        End Function

        ''' <summary>
        ''' Uses the vw unit, unlike the height counterpart, which uses vh.
        ''' </summary>
        Friend Shared Function FromViewPointPercentage(pPercentage As Double) As CssStyleWidthProperty
            Return New CssStyleWidthProperty(pPercentage, CssStyleLengthValueProperty.LengthType.ViewPortWidthPercentage)
        End Function

        ''' <summary>
        ''' Double.MinValue is a placeholder; "auto" is written without reading it.
        ''' </summary>
        Friend Shared Function FromAuto() As CssStyleWidthProperty
            Return New CssStyleWidthProperty(Double.MinValue, CssStyleLengthValueProperty.LengthType.[Auto])
        End Function

        Friend Shared Function FromMinContent() As CssStyleWidthProperty
            Return New CssStyleWidthProperty(Double.MinValue, CssStyleLengthValueProperty.LengthType.[MinimumContent])
        End Function


#End Region

    End Class
    ''' <summary>
    ''' The CSS "text-align" property. It can convert to and from the alignment enum used elsewhere
    ''' in the program.
    ''' </summary>
    Friend Class CssStyleTextAlignProperty
        Inherits CssStyleTextValueProperty


#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "text-align"
#End Region

#Region "Instantiation"

        Private Sub New(pText As String)
            MyBase.New(pText)
        End Sub
        Friend Shared Function FromLeft() As CssStyleTextAlignProperty
            Return New CssStyleTextAlignProperty("left")
        End Function

        Friend Shared Function FromCenter() As CssStyleTextAlignProperty
            Return New CssStyleTextAlignProperty("center")
        End Function

        Friend Shared Function FromRight() As CssStyleTextAlignProperty
            Return New CssStyleTextAlignProperty("right")
        End Function

        Friend Shared Function FromJustify() As CssStyleTextAlignProperty
            Return New CssStyleTextAlignProperty("justify")
        End Function

        ''' <summary>
        ''' Maps the four alignment members to their CSS keywords. Any other value of the enum
        ''' throws instead of producing a declaration.
        ''' </summary>
        Friend Shared Function FromHorizontalContentAlignment(pAlignment As HorizontalContentAlignment) As CssStyleTextAlignProperty
            Select Case pAlignment
                Case HorizontalContentAlignment.Left
                    Return CssStyleTextAlignProperty.FromLeft()
                Case HorizontalContentAlignment.Centered
                    Return CssStyleTextAlignProperty.FromCenter()
                Case HorizontalContentAlignment.Right
                    Return CssStyleTextAlignProperty.FromRight()
                Case HorizontalContentAlignment.Justified
                    Return CssStyleTextAlignProperty.FromJustify()
                Case Else
                    Throw New Exception($"The horizontal content alignment '{pAlignment.ToString()}' cannot be converted to a CSS style text-align property.")
            End Select
        End Function

        ''' <summary>
        ''' Accepts any string as given. Text that is not one of the four keywords is stored without
        ''' complaint, but a later call to ToHorizontalContentAlignment on it throws.
        ''' </summary>
        Friend Shared Function FromTextAlign(pTextAlign As String) As CssStyleTextAlignProperty
            Return New CssStyleTextAlignProperty(pTextAlign)
        End Function
#End Region

#Region "Methods"
        ''' <summary>
        ''' Reverse of FromHorizontalContentAlignment, so objects built by the keyword factories
        ''' convert back to the same member.
        ''' </summary>
        Friend Function ToHorizontalContentAlignment() As HorizontalContentAlignment
            ' Lower-casing makes the match case-insensitive, so "Center" maps to Centered. Text
            ' set to Nothing through FromTextAlign raises a NullReferenceException here.
            Select Case Me.Text.ToLower()
                Case "left"
                    Return HorizontalContentAlignment.Left
                Case "center"
                    Return HorizontalContentAlignment.Centered
                Case "right"
                    Return HorizontalContentAlignment.Right
                Case "justify"
                    Return HorizontalContentAlignment.Justified
                Case Else
                    Throw New Exception($"The text-align '{Me.Text}' cannot be converted to a horizontal content alignment.")
            End Select
        End Function
#End Region
    End Class

    ''' <summary>
    ''' The CSS "font-family" property. The name is written as given, so a family name that needs
    ''' quotes must already contain them.
    ''' </summary>
    Friend Class CssStyleFontFamilyProperty
        Inherits CssStyleTextValueProperty


#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "font-family"
#End Region

#Region "Instantiation"

        Private Sub New(pText As String)
            MyBase.New(pText)
        End Sub

        Friend Shared Function FromFontFamilyName(pName As String) As CssStyleFontFamilyProperty
            Return New CssStyleFontFamilyProperty(pName)
        End Function
#End Region
    End Class
    ''' <summary>
    ''' The CSS "font-style" property, limited to normal and italic by the private constructor.
    ''' </summary>
    Friend Class CssStyleFontStyleProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "font-style"
#End Region

#Region "Instantiation"

        Private Sub New(pText As String)
            MyBase.New(pText)
        End Sub

        Friend Shared Function FromNormal() As CssStyleFontStyleProperty
            Return New CssStyleFontStyleProperty("normal")
        End Function
        Friend Shared Function FromItalic() As CssStyleFontStyleProperty
            Return New CssStyleFontStyleProperty("italic")
        End Function
#End Region
    End Class
    ''' <summary>
    ''' The CSS "padding-top" property. It takes whole pixel values, like the other padding
    ''' properties.
    ''' </summary>
    Friend Class CssStylePaddingTopProperty
        Inherits CssStyleLengthValueProperty


#Region "Properties"
        Friend Overrides ReadOnly Property Name As String = "padding-top"
#End Region
#Region "Instantiation"

        Protected Sub New(pValue As Integer, pType As LengthType)
            MyBase.New(pValue, pType)
        End Sub

        Friend Shared Function FromPixels(pPixels As Int32) As CssStylePaddingTopProperty
            Return New CssStylePaddingTopProperty(pPixels, CssStyleLengthValueProperty.LengthType.[Pixels])
        End Function

#End Region

    End Class

End Namespace
