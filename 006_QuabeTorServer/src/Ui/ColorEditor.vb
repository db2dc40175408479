' Builds a color chooser control out of framework components, offering three ways to choose a
' color: a 7×7 palette of swatch buttons, three channel fields (0–255), or a hex code field. The
' constructor adds the child components in a fixed order. Every private accessor property below
' fetches a child by its index in that order, so the construction sequence and the accessors must
' stay aligned. A mode dropdown decides which inputs are shown. UpdateUserInterface applies the
' mode and recomputes the read-only preview whenever an input loses focus, Enter is pressed in the
' hex field, or the mode changes. Palette clicks are reported through the ColorPicked event, while
' typed colors are read back through GetConfiguredColor.
Imports System.Drawing

Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Web

Namespace Ui
  ''' <summary>
  ''' Represents a color editor.
  ''' </summary>
  Friend Class ColorEditor
    Inherits Control

#Region "Required subcomponents"

    ''' <summary>
    ''' The mode dropdown is child 0. Like every accessor in this region, it holds no reference of
    ''' its own: it looks the child up by position and casts it on each access. Inserting, removing
    ''' or reordering items in the constructor's ChildComponents list therefore shifts every index
    ''' used here.
    ''' </summary>
    Private ReadOnly Property ModeField As DropDownField
      Get
        Return Me.ChildComponents(0).CastAs(Of DropDownField)
      End Get
    End Property

    ''' <summary>
    ''' Child 1 is the horizontal row holding the seven palette columns. It is hidden in the Rgb and
    ''' Hex modes.
    ''' </summary>
    Private ReadOnly Property PredefinedColorsContainer As Container
      Get
        Return Me.ChildComponents(1).CastAs(Of Container)
      End Get
    End Property
    ''' <summary>
    ''' Columns sit inside the palette row in this order: Gray (index 0), Green, Blue, Yellow,
    ''' Orange, Red, Magenta (index 6). Each column accessor hard-codes its index to match the order
    ''' of the constructor's AddItems call.
    ''' </summary>
    Private ReadOnly Property PredefinedColorsContainer_GrayColorsContainer As Container
      Get
        Return Me.PredefinedColorsContainer.Components(0).CastAs(Of Container)
      End Get
    End Property
    ''' <summary>
    ''' Within each column, buttons are indexed 0 to 6 from top to bottom. In the gray column, index
    ''' 0 is white and index 6 is black, with five grays between them that darken as the index
    ''' rises.
    ''' </summary>
    Private ReadOnly Property PredefinedColorsContainer_GrayColorsContainer_WhiteButton As Button
      Get
        Return Me.PredefinedColorsContainer_GrayColorsContainer.Components(0).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GrayColorsContainer_Gray1Button As Button
      Get
        Return Me.PredefinedColorsContainer_GrayColorsContainer.Components(1).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GrayColorsContainer_Gray2Button As Button
      Get
        Return Me.PredefinedColorsContainer_GrayColorsContainer.Components(2).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GrayColorsContainer_Gray3Button As Button
      Get
        Return Me.PredefinedColorsContainer_GrayColorsContainer.Components(3).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GrayColorsContainer_Gray4Button As Button
      Get
        Return Me.PredefinedColorsContainer_GrayColorsContainer.Components(4).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GrayColorsContainer_Gray5Button As Button
      Get
        Return Me.PredefinedColorsContainer_GrayColorsContainer.Components(5).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GrayColorsContainer_BlackButton As Button
      Get
        Return Me.PredefinedColorsContainer_GrayColorsContainer.Components(6).CastAs(Of Button)
      End Get
    End Property
    ''' <summary>
    ''' The green column is index 1 of the palette row. Its seven buttons run from the lightest
    ''' shade at index 0 to the darkest at index 6, the same layout the remaining columns use.
    ''' </summary>
    Private ReadOnly Property PredefinedColorsContainer_GreenColorsContainer As Container
      Get
        Return Me.PredefinedColorsContainer.Components(1).CastAs(Of Container)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GreenColorsContainer_Green1Button As Button
      Get
        Return Me.PredefinedColorsContainer_GreenColorsContainer.Components(0).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GreenColorsContainer_Green2Button As Button
      Get
        Return Me.PredefinedColorsContainer_GreenColorsContainer.Components(1).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GreenColorsContainer_Green3Button As Button
      Get
        Return Me.PredefinedColorsContainer_GreenColorsContainer.Components(2).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GreenColorsContainer_Green4Button As Button
      Get
        Return Me.PredefinedColorsContainer_GreenColorsContainer.Components(3).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GreenColorsContainer_Green5Button As Button
      Get
        Return Me.PredefinedColorsContainer_GreenColorsContainer.Components(4).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GreenColorsContainer_Green6Button As Button
      Get
        Return Me.PredefinedColorsContainer_GreenColorsContainer.Components(5).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_GreenColorsContainer_Green7Button As Button
      Get
        Return Me.PredefinedColorsContainer_GreenColorsContainer.Components(6).CastAs(Of Button)
      End Get
    End Property
    ''' <summary>
    ''' The blue column is index 2 of the palette row.
    ''' </summary>
    Private ReadOnly Property PredefinedColorsContainer_BlueColorsContainer As Container
      Get
        Return Me.PredefinedColorsContainer.Components(2).CastAs(Of Container)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_BlueColorsContainer_Blue1Button As Button
      Get
        Return Me.PredefinedColorsContainer_BlueColorsContainer.Components(0).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_BlueColorsContainer_Blue2Button As Button
      Get
        Return Me.PredefinedColorsContainer_BlueColorsContainer.Components(1).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_BlueColorsContainer_Blue3Button As Button
      Get
        Return Me.PredefinedColorsContainer_BlueColorsContainer.Components(2).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_BlueColorsContainer_Blue4Button As Button
      Get
        Return Me.PredefinedColorsContainer_BlueColorsContainer.Components(3).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_BlueColorsContainer_Blue5Button As Button
      Get
        Return Me.PredefinedColorsContainer_BlueColorsContainer.Components(4).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_BlueColorsContainer_Blue6Button As Button
      Get
        Return Me.PredefinedColorsContainer_BlueColorsContainer.Components(5).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_BlueColorsContainer_Blue7Button As Button
      Get
        Return Me.PredefinedColorsContainer_BlueColorsContainer.Components(6).CastAs(Of Button)
      End Get
    End Property
    ''' <summary>
    ''' The yellow column is index 3 of the palette row.
    ''' </summary>
    Private ReadOnly Property PredefinedColorsContainer_YellowColorsContainer As Container
      Get
        Return Me.PredefinedColorsContainer.Components(3).CastAs(Of Container)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_YellowColorsContainer_Yellow1Button As Button
      Get
        Return Me.PredefinedColorsContainer_YellowColorsContainer.Components(0).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_YellowColorsContainer_Yellow2Button As Button
      Get
        Return Me.PredefinedColorsContainer_YellowColorsContainer.Components(1).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_YellowColorsContainer_Yellow3Button As Button
      Get
        Return Me.PredefinedColorsContainer_YellowColorsContainer.Components(2).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_YellowColorsContainer_Yellow4Button As Button
      Get
        Return Me.PredefinedColorsContainer_YellowColorsContainer.Components(3).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_YellowColorsContainer_Yellow5Button As Button
      Get
        Return Me.PredefinedColorsContainer_YellowColorsContainer.Components(4).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_YellowColorsContainer_Yellow6Button As Button
      Get
        Return Me.PredefinedColorsContainer_YellowColorsContainer.Components(5).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_YellowColorsContainer_Yellow7Button As Button
      Get
        Return Me.PredefinedColorsContainer_YellowColorsContainer.Components(6).CastAs(Of Button)
      End Get
    End Property
    ''' <summary>
    ''' The orange column is index 4 of the palette row.
    ''' </summary>
    Private ReadOnly Property PredefinedColorsContainer_OrangeColorsContainer As Container
      Get
        Return Me.PredefinedColorsContainer.Components(4).CastAs(Of Container)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_OrangeColorsContainer_Orange1Button As Button
      Get
        Return Me.PredefinedColorsContainer_OrangeColorsContainer.Components(0).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_OrangeColorsContainer_Orange2Button As Button
      Get
        Return Me.PredefinedColorsContainer_OrangeColorsContainer.Components(1).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_OrangeColorsContainer_Orange3Button As Button
      Get
        Return Me.PredefinedColorsContainer_OrangeColorsContainer.Components(2).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_OrangeColorsContainer_Orange4Button As Button
      Get
        Return Me.PredefinedColorsContainer_OrangeColorsContainer.Components(3).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_OrangeColorsContainer_Orange5Button As Button
      Get
        Return Me.PredefinedColorsContainer_OrangeColorsContainer.Components(4).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_OrangeColorsContainer_Orange6Button As Button
      Get
        Return Me.PredefinedColorsContainer_OrangeColorsContainer.Components(5).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_OrangeColorsContainer_Orange7Button As Button
      Get
        Return Me.PredefinedColorsContainer_OrangeColorsContainer.Components(6).CastAs(Of Button)
      End Get
    End Property
    ''' <summary>
    ''' The red column is index 5 of the palette row.
    ''' </summary>
    Private ReadOnly Property PredefinedColorsContainer_RedColorsContainer As Container
      Get
        Return Me.PredefinedColorsContainer.Components(5).CastAs(Of Container)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_RedColorsContainer_Red1Button As Button
      Get
        Return Me.PredefinedColorsContainer_RedColorsContainer.Components(0).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_RedColorsContainer_Red2Button As Button
      Get
        Return Me.PredefinedColorsContainer_RedColorsContainer.Components(1).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_RedColorsContainer_Red3Button As Button
      Get
        Return Me.PredefinedColorsContainer_RedColorsContainer.Components(2).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_RedColorsContainer_Red4Button As Button
      Get
        Return Me.PredefinedColorsContainer_RedColorsContainer.Components(3).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_RedColorsContainer_Red5Button As Button
      Get
        Return Me.PredefinedColorsContainer_RedColorsContainer.Components(4).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_RedColorsContainer_Red6Button As Button
      Get
        Return Me.PredefinedColorsContainer_RedColorsContainer.Components(5).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_RedColorsContainer_Red7Button As Button
      Get
        Return Me.PredefinedColorsContainer_RedColorsContainer.Components(6).CastAs(Of Button)
      End Get
    End Property
    ''' <summary>
    ''' The magenta column is index 6, the last column of the palette row. Adding an eighth column
    ''' would also require changing the 14.3% width given to each column.
    ''' </summary>
    Private ReadOnly Property PredefinedColorsContainer_MagentaColorsContainer As Container
      Get
        Return Me.PredefinedColorsContainer.Components(6).CastAs(Of Container)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_MagentaColorsContainer_Magenta1Button As Button
      Get
        Return Me.PredefinedColorsContainer_MagentaColorsContainer.Components(0).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_MagentaColorsContainer_Magenta2Button As Button
      Get
        Return Me.PredefinedColorsContainer_MagentaColorsContainer.Components(1).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_MagentaColorsContainer_Magenta3Button As Button
      Get
        Return Me.PredefinedColorsContainer_MagentaColorsContainer.Components(2).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_MagentaColorsContainer_Magenta4Button As Button
      Get
        Return Me.PredefinedColorsContainer_MagentaColorsContainer.Components(3).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_MagentaColorsContainer_Magenta5Button As Button
      Get
        Return Me.PredefinedColorsContainer_MagentaColorsContainer.Components(4).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_MagentaColorsContainer_Magenta6Button As Button
      Get
        Return Me.PredefinedColorsContainer_MagentaColorsContainer.Components(5).CastAs(Of Button)
      End Get
    End Property
    Private ReadOnly Property PredefinedColorsContainer_MagentaColorsContainer_Magenta7Button As Button
      Get
        Return Me.PredefinedColorsContainer_MagentaColorsContainer.Components(6).CastAs(Of Button)
      End Get
    End Property

    ''' <summary>
    ''' Children 2, 3 and 4 are the red, green and blue channel fields, each created with the bounds
    ''' 0 and 255. UpdateUserInterface feeds their values straight into Color.FromArgb.
    ''' </summary>
    Private ReadOnly Property RField As NumberField
      Get
        Return Me.ChildComponents(2).CastAs(Of NumberField)
      End Get
    End Property

    Private ReadOnly Property GField As NumberField
      Get
        Return Me.ChildComponents(3).CastAs(Of NumberField)
      End Get
    End Property

    Private ReadOnly Property BField As NumberField
      Get
        Return Me.ChildComponents(4).CastAs(Of NumberField)
      End Get
    End Property

    ''' <summary>
    ''' Child 5 is the hex text field. UpdateUserInterface validates it and may overwrite its text.
    ''' </summary>
    Private ReadOnly Property HexCodeField As TextField
      Get
        Return Me.ChildComponents(5).CastAs(Of TextField)
      End Get
    End Property

    ''' <summary>
    ''' Child 6 is the preview. It holds the color that GetConfiguredColor returns in the Rgb and
    ''' Hex modes, and the constructor makes it read-only, so only this class changes it.
    ''' </summary>
    Private ReadOnly Property PreviewField As ColorField
      Get
        Return Me.ChildComponents(6).CastAs(Of ColorField)
      End Get
    End Property
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ColorEditor"/> class.
    ''' </summary>
    Friend Sub New()
      ' The order of this array defines the index of every child used by the accessors above. The
      ' three channel fields are constructed with the bounds 0 and 255, which matches the range
      ' Color.FromArgb accepts.
      Me.ChildComponents.AddItems({
        New DropDownField("Mode"),
        New Container(ComponentLength.FromPercentage(100), ComponentLength.FromAutomatic, ControlStackDirection.Horizontal, 10, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top),
        New NumberField("R", 0, 255),
        New NumberField("G", 0, 255),
        New NumberField("B", 0, 255),
        New TextField("Hex Code"),
        New ColorField("Preview")
      })

      ' Fills the dropdown from the ColorEditorMode enum. The enum's values are therefore the tags
      ' that GetSelectedTag later returns.
      Me.ModeField.PopulateEnumValues(Of ColorEditorMode)()

      ' Adds a 10-pixel top margin to separate the palette row from the mode dropdown above it.
      Me.PredefinedColorsContainer.CustomCssStyleProperties.Add(CssStyleMarginTopProperty.FromPixels(10))
      ' Creates seven columns, each 14.3% of the row's width, so together they fill roughly the
      ' full row (7 × 14.3 = 100.1). Each column stacks its buttons vertically with 5 units of
      ' spacing and centers them. The column order here fixes the column indexes that the
      ' accessors use.
      Me.PredefinedColorsContainer.Components.AddItems({
        New Container(ComponentLength.FromPercentage(14.3), ComponentLength.FromAutomatic, ControlStackDirection.Vertical, 5, ControlHorizontalAlignment.Center, ControlVerticalAlignment.Center),   ' Gray
        New Container(ComponentLength.FromPercentage(14.3), ComponentLength.FromAutomatic, ControlStackDirection.Vertical, 5, ControlHorizontalAlignment.Center, ControlVerticalAlignment.Center),   ' Green
        New Container(ComponentLength.FromPercentage(14.3), ComponentLength.FromAutomatic, ControlStackDirection.Vertical, 5, ControlHorizontalAlignment.Center, ControlVerticalAlignment.Center),   ' Blue
        New Container(ComponentLength.FromPercentage(14.3), ComponentLength.FromAutomatic, ControlStackDirection.Vertical, 5, ControlHorizontalAlignment.Center, ControlVerticalAlignment.Center),   ' Yellow
        New Container(ComponentLength.FromPercentage(14.3), ComponentLength.FromAutomatic, ControlStackDirection.Vertical, 5, ControlHorizontalAlignment.Center, ControlVerticalAlignment.Center),   ' Orange
        New Container(ComponentLength.FromPercentage(14.3), ComponentLength.FromAutomatic, ControlStackDirection.Vertical, 5, ControlHorizontalAlignment.Center, ControlVerticalAlignment.Center),   ' Red
        New Container(ComponentLength.FromPercentage(14.3), ComponentLength.FromAutomatic, ControlStackDirection.Vertical, 5, ControlHorizontalAlignment.Center, ControlVerticalAlignment.Center)    ' Magenta
      })
      ' Each column receives exactly seven buttons, matching the indexes 0 to 6 used by its button
      ' accessors. The background colors can only be assigned after this call, because the
      ' accessors look the buttons up by position.
      Me.PredefinedColorsContainer_GrayColorsContainer.Components.AddItems({
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button()
      })
      ' Each swatch's color is stored only as a background-color CSS property. The loop further
      ' down reads the color back out of that property into the button's Tag, so this property is
      ' the single source of both the displayed color and the reported color.
      Me.PredefinedColorsContainer_GrayColorsContainer_WhiteButton.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.White))
      Me.PredefinedColorsContainer_GrayColorsContainer_Gray1Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(242, 242, 242)))
      Me.PredefinedColorsContainer_GrayColorsContainer_Gray2Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(216, 216, 216)))
      Me.PredefinedColorsContainer_GrayColorsContainer_Gray3Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(165, 165, 165)))
      Me.PredefinedColorsContainer_GrayColorsContainer_Gray4Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(127, 127, 127)))
      Me.PredefinedColorsContainer_GrayColorsContainer_Gray5Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(63, 63, 63)))
      Me.PredefinedColorsContainer_GrayColorsContainer_BlackButton.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.Black))
      Me.PredefinedColorsContainer_GreenColorsContainer.Components.AddItems({
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button()
      })
      ' Green shades, from the lightest at the top to the darkest at the bottom. For example, the
      ' middle swatch (index 3) is RGB 112, 173, 71.
      Me.PredefinedColorsContainer_GreenColorsContainer_Green1Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(226, 239, 217)))
      Me.PredefinedColorsContainer_GreenColorsContainer_Green2Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(197, 224, 179)))
      Me.PredefinedColorsContainer_GreenColorsContainer_Green3Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(168, 208, 141)))
      Me.PredefinedColorsContainer_GreenColorsContainer_Green4Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(112, 173, 71)))
      Me.PredefinedColorsContainer_GreenColorsContainer_Green5Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(83, 129, 53)))
      Me.PredefinedColorsContainer_GreenColorsContainer_Green6Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(55, 86, 35)))
      Me.PredefinedColorsContainer_GreenColorsContainer_Green7Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(39, 61, 25)))
      Me.PredefinedColorsContainer_BlueColorsContainer.Components.AddItems({
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button()
      })
      ' Blue shades, lightest to darkest. The middle swatch (index 3) is RGB 91, 155, 213.
      Me.PredefinedColorsContainer_BlueColorsContainer_Blue1Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(222, 235, 246)))
      Me.PredefinedColorsContainer_BlueColorsContainer_Blue2Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(189, 215, 238)))
      Me.PredefinedColorsContainer_BlueColorsContainer_Blue3Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(156, 195, 229)))
      Me.PredefinedColorsContainer_BlueColorsContainer_Blue4Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(91, 155, 213)))
      Me.PredefinedColorsContainer_BlueColorsContainer_Blue5Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(46, 117, 181)))
      Me.PredefinedColorsContainer_BlueColorsContainer_Blue6Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(30, 78, 121)))
      Me.PredefinedColorsContainer_BlueColorsContainer_Blue7Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(22, 59, 91)))
      Me.PredefinedColorsContainer_YellowColorsContainer.Components.AddItems({
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button()
      })
      ' Yellow shades, lightest to darkest. The fourth swatch is RGB 255, 192, 0.
      Me.PredefinedColorsContainer_YellowColorsContainer_Yellow1Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(255, 242, 204)))
      Me.PredefinedColorsContainer_YellowColorsContainer_Yellow2Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(254, 229, 153)))
      Me.PredefinedColorsContainer_YellowColorsContainer_Yellow3Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(255, 217, 101)))
      Me.PredefinedColorsContainer_YellowColorsContainer_Yellow4Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(255, 192, 0)))
      Me.PredefinedColorsContainer_YellowColorsContainer_Yellow5Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(191, 144, 0)))
      Me.PredefinedColorsContainer_YellowColorsContainer_Yellow6Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(127, 96, 0)))
      Me.PredefinedColorsContainer_YellowColorsContainer_Yellow7Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(107, 80, 0)))
      Me.PredefinedColorsContainer_OrangeColorsContainer.Components.AddItems({
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button()
      })
      ' Orange shades, lightest to darkest. The fourth swatch is RGB 255, 142, 43.
      Me.PredefinedColorsContainer_OrangeColorsContainer_Orange1Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(255, 243, 232)))
      Me.PredefinedColorsContainer_OrangeColorsContainer_Orange2Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(255, 229, 198)))
      Me.PredefinedColorsContainer_OrangeColorsContainer_Orange3Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(255, 187, 127)))
      Me.PredefinedColorsContainer_OrangeColorsContainer_Orange4Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(255, 142, 43)))
      Me.PredefinedColorsContainer_OrangeColorsContainer_Orange5Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(255, 105, 5)))
      Me.PredefinedColorsContainer_OrangeColorsContainer_Orange6Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(168, 69, 3)))
      Me.PredefinedColorsContainer_OrangeColorsContainer_Orange7Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(135, 55, 2)))
      Me.PredefinedColorsContainer_RedColorsContainer.Components.AddItems({
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button()
      })
      ' Red shades, lightest to darkest. The fourth swatch is RGB 234, 81, 60.
      Me.PredefinedColorsContainer_RedColorsContainer_Red1Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(249, 217, 217)))
      Me.PredefinedColorsContainer_RedColorsContainer_Red2Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(244, 187, 178)))
      Me.PredefinedColorsContainer_RedColorsContainer_Red3Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(242, 163, 145)))
      Me.PredefinedColorsContainer_RedColorsContainer_Red4Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(234, 81, 60)))
      Me.PredefinedColorsContainer_RedColorsContainer_Red5Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(196, 31, 19)))
      Me.PredefinedColorsContainer_RedColorsContainer_Red6Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(140, 15, 11)))
      Me.PredefinedColorsContainer_RedColorsContainer_Red7Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(102, 11, 8)))
      Me.PredefinedColorsContainer_MagentaColorsContainer.Components.AddItems({
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button(),
        New Button()
      })
      ' Magenta shades, lightest to darkest. The fourth swatch is RGB 239, 124, 255.
      Me.PredefinedColorsContainer_MagentaColorsContainer_Magenta1Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(249, 227, 240)))
      Me.PredefinedColorsContainer_MagentaColorsContainer_Magenta2Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(252, 215, 243)))
      Me.PredefinedColorsContainer_MagentaColorsContainer_Magenta3Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(255, 204, 247)))
      Me.PredefinedColorsContainer_MagentaColorsContainer_Magenta4Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(239, 124, 255)))
      Me.PredefinedColorsContainer_MagentaColorsContainer_Magenta5Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(215, 82, 242)))
      Me.PredefinedColorsContainer_MagentaColorsContainer_Magenta6Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(161, 26, 188)))
      Me.PredefinedColorsContainer_MagentaColorsContainer_Magenta7Button.CustomCssStyleProperties.Add(CssStyleBackgroundColorProperty.FromColor(Color.FromArgb(117, 19, 137)))

      ' This loop has to run after every swatch color has been assigned above. It walks all 7
      ' columns × 7 buttons = 49 swatches and gives each a fixed 20 × 20 size and a shared CSS
      ' class. It then copies the button's color into Tag so that the click handler can report it.
      For Each vButtonsContainer As Container In Me.PredefinedColorsContainer.Components
        For Each vButton As Button In vButtonsContainer.Components
          vButton.Width = ComponentLength.FromAbsolute(20)
          vButton.Height = ComponentLength.FromAbsolute(20)
          vButton.CustomCssClassName = "Base_ColorEditor_PredefinedColorButton"
          ' Scans the button's CSS properties for the background color. If a button carried more
          ' than one background-color property, the last one in the list would end up in Tag.
          For Each vCustomCssStyleProperty As CssStyleProperty In vButton.CustomCssStyleProperties
            If TypeOf (vCustomCssStyleProperty) Is CssStyleBackgroundColorProperty Then
              vButton.Tag = (CType(vCustomCssStyleProperty, CssStyleBackgroundColorProperty)).Color
            End If
          Next

          ' Each pass of a For Each loop has its own loop variable, so each lambda captures its
          ' own button. A click therefore raises ColorPicked with that button's color, read from
          ' Tag. The sender string is ignored.
          AddHandler vButton.Clicked, Sub(pSender As String)
                                        RaiseEvent ColorPicked(DirectCast(vButton.Tag, Color))
                                      End Sub
        Next
      Next

      ' Users cannot edit the preview directly. Its color comes only from the channel fields or
      ' the hex field, through UpdateUserInterface.
      Me.PreviewField.IsReadOnly = True

      ' A mode change first refreshes visibility and the preview, then announces the new mode (see
      ' ModeFld_SelectionChanged).
      AddHandler Me.ModeField.SelectionChanged, AddressOf Me.ModeFld_SelectionChanged
      ' The preview is recomputed only when a channel field loses focus, not on every keystroke.
      ' GetConfiguredColor therefore returns the values as they stood at the last recompute.
      AddHandler Me.RField.LostFocus, Sub() Me.UpdateUserInterface()
      AddHandler Me.GField.LostFocus, Sub() Me.UpdateUserInterface()
      AddHandler Me.BField.LostFocus, Sub() Me.UpdateUserInterface()
      AddHandler Me.HexCodeField.LostFocus, Sub() Me.UpdateUserInterface()
      ' In the hex field, pressing Enter triggers the same recompute as losing focus. This allows
      ' validation without leaving the field.
      AddHandler Me.HexCodeField.OnEnterKeyPressed, Sub() Me.UpdateUserInterface()
      ' This initial call applies the starting mode's visibility, so that only the inputs for that
      ' mode are shown from the first render.
      Me.UpdateUserInterface()

      ' Raises ModeChanged with the starting mode, read from the dropdown with Pick passed to
      ' GetSelectedTag as the argument.
      RaiseEvent ModeChanged(Me.ModeField.GetSelectedTag(Of ColorEditorMode)(ColorEditorMode.Pick))
    End Sub
#End Region

#Region "Overrides"

    ''' <see cref="Control.GetBoxWidth"/>
    Friend Overrides Function GetBoxWidth() As ComponentLength
      ' The editor spans the full width of its parent.
      Return ComponentLength.FromPercentage(100)
    End Function

    ''' <see cref="Control.GetBoxHeight"/>
    Friend Overrides Function GetBoxHeight() As ComponentLength
      ' The editor's height follows its content, which changes as the mode hides or shows inputs.
      Return ComponentLength.FromAutomatic
    End Function

    ''' <summary>
    ''' The mode dropdown, palette row, channel fields, hex field and preview are stacked top to
    ''' bottom.
    ''' </summary>
    Friend Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function
    ''' <summary>
    ''' Vertical spacing of 10 between the stacked children. This matches the 10 used as spacing
    ''' between the palette columns.
    ''' </summary>
    Protected Overrides Function GetBoxStackSpacing() As Double
      Return 10
    End Function
#End Region

#Region "Functions"
    ''' <summary>
    ''' Returns the color the user has configured. In Pick mode it always returns Color.Empty,
    ''' because a palette choice is delivered only through the ColorPicked event and is not stored
    ''' here. In the Rgb and Hex modes it returns the preview color. That color reflects the last
    ''' UpdateUserInterface run, so unfinished typing in a focused field is not included.
    ''' </summary>
    Friend Function GetConfiguredColor() As Color
      Select Case Me.ModeField.GetSelectedTag(Of ColorEditorMode)(ColorEditorMode.Pick)
        Case ColorEditorMode.Pick
          Return Color.Empty
        Case ColorEditorMode.Rgb, ColorEditorMode.Hex
          Return Me.PreviewField.Color
      End Select
    End Function

    ''' <summary>
    ''' Applies the current mode in two passes: first the visibility of each input, then a recompute
    ''' of the preview from the inputs of that mode. Pick mode leaves the preview color unchanged.
    ''' Each mode reads only its own inputs, so the channel fields and the hex code are never kept
    ''' in step with each other.
    ''' </summary>
    Private Sub UpdateUserInterface()
      Select Case Me.ModeField.GetSelectedTag(Of ColorEditorMode)(ColorEditorMode.Pick)
        ' Pick mode shows only the palette. The preview is hidden because clicks are reported
        ' through ColorPicked instead.
        Case ColorEditorMode.Pick
          Me.PredefinedColorsContainer.Visible = True
          Me.RField.Visible = False
          Me.GField.Visible = False
          Me.BField.Visible = False
          Me.HexCodeField.Visible = False
          Me.PreviewField.Visible = False
        ' Rgb mode hides the palette and the hex field. It shows the three channel fields and the
        ' preview.
        Case ColorEditorMode.Rgb
          Me.PredefinedColorsContainer.Visible = False
          Me.RField.Visible = True
          Me.GField.Visible = True
          Me.BField.Visible = True
          Me.HexCodeField.Visible = False
          Me.PreviewField.Visible = True
        ' Hex mode shows only the hex field and the preview.
        Case ColorEditorMode.Hex
          Me.PredefinedColorsContainer.Visible = False
          Me.RField.Visible = False
          Me.GField.Visible = False
          Me.BField.Visible = False
          Me.HexCodeField.Visible = True
          Me.PreviewField.Visible = True
      End Select

      ' The mode is read again here rather than kept from the first pass. Both passes read the
      ' same dropdown selection, so they agree unless that selection changes between them.
      Select Case Me.ModeField.GetSelectedTag(Of ColorEditorMode)(ColorEditorMode.Pick)
        Case ColorEditorMode.Rgb
          ' Builds an opaque color from the three channel values. For example, R = 46, G = 117, B
          ' = 181 gives the preview RGB 46, 117, 181. Color.FromArgb throws for any value outside
          ' 0 to 255, so it depends on the fields' 0–255 bounds.
          Me.PreviewField.Color = Color.FromArgb(Me.RField.Value, Me.GField.Value, Me.BField.Value)
        Case ColorEditorMode.Hex
          ' Text that ColorSupporter.ValidateHexCode rejects is replaced rather than kept. The
          ' preview becomes white and the field is rewritten to "#FFFFFF", so the field and the
          ' preview stay consistent after every recompute.
          If Not ColorSupporter.ValidateHexCode(Me.HexCodeField.Text) Then
            Me.PreviewField.Color = Color.White
            Me.HexCodeField.Text = "#FFFFFF"
          Else
            ' Valid text is converted by ColorSupporter.FromCssColorValue. For example, "#5B9BD5"
            ' gives the preview color parsed from that code.
            Me.PreviewField.Color = ColorSupporter.FromCssColorValue(Me.HexCodeField.Text)
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Refreshes the UI before raising ModeChanged. Handlers of ModeChanged therefore already see
    ''' the new visibility and an up-to-date preview, for example when they call GetConfiguredColor.
    ''' </summary>
    Private Sub ModeFld_SelectionChanged()
      Me.UpdateUserInterface()
      RaiseEvent ModeChanged(Me.ModeField.GetSelectedTag(Of ColorEditorMode)(ColorEditorMode.Pick))
    End Sub

#End Region

    ''' <summary>
    ''' The dropdown options come from these members, and the Localization attribute carries the key
    ''' "Core.Ui.ColorEditor". The numeric values 0 to 2 are the tags that GetSelectedTag returns
    ''' and that both Select blocks and GetConfiguredColor switch on.
    ''' </summary>
    <Localization.Localization("Core.Ui.ColorEditor")>
    Friend Enum ColorEditorMode As Byte
      Pick = 0
      Rgb = 1
      Hex = 2
    End Enum

    ''' <summary>
    ''' Raised from the constructor and after every dropdown change, always after
    ''' UpdateUserInterface has run.
    ''' </summary>
    Friend Event ModeChanged(pMode As ColorEditorMode)
    ''' <summary>
    ''' Raised once per swatch click with that swatch's color. GetConfiguredColor does not record
    ''' this color, so listeners must keep it themselves.
    ''' </summary>
    Friend Event ColorPicked(pColor As Color)
  End Class
End Namespace
