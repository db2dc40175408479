''' <summary>
''' Holds the per-attribute style values for a data-table cell: font, text colour, alignment,
''' format, wrapping, background, the line type, width and colour of each of the four borders, and
''' four paddings. Each attribute is its own typed style-property wrapper, and every one starts as
''' Nothing, so a fresh instance sets no attribute until a caller assigns one. It is the cell style
''' type that DataTableCellStyleApplicationSettingsStructure binds into its generic base.
''' </summary>
Public Class DataTableCellStyleStructure
  Inherits StyleStructure

  ''' <summary>
  ''' Font settings are split across FontName, FontSize, TextColor and the three Boolean flags
  ''' below, and each can stay Nothing independently of the others.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property FontName As StringStylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property FontSize As Int16StylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property TextColor As ColorStylePropertyStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property HorizontalContentAlignment As HorizontalContentAlignmentStylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property VerticalContentAlignment As VerticalContentAlignmentStylePropertyStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property FontBold As BooleanStylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property FontItalic As BooleanStylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property FontUnderlined As BooleanStylePropertyStructure = Nothing

  ''' <summary>
  ''' Format is a free string wrapped in a style property, and nothing here checks what it contains.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property Format As StringStylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property WrapText As BooleanStylePropertyStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property BackgroundPattern As TexturePatternStylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property BackgroundColor As ColorStylePropertyStructure = Nothing

  ''' <summary>
  ''' Each border side uses the same trio of line type, Int16 width and colour, repeated for the
  ''' bottom, left and right sides below.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property TopBorderLineType As LineTypeStylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property TopBorderWidth As Int16StylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property TopBorderColor As ColorStylePropertyStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property BottomBorderLineType As LineTypeStylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property BottomBorderWidth As Int16StylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property BottomBorderColor As ColorStylePropertyStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property LeftBorderLineType As LineTypeStylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property LeftBorderWidth As Int16StylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property LeftBorderColor As ColorStylePropertyStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property RightBorderLineType As LineTypeStylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property RightBorderWidth As Int16StylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property RightBorderColor As ColorStylePropertyStructure = Nothing

  ''' <summary>
  ''' Paddings use Int16 wrappers like the border widths, one per side.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property TopPadding As Int16StylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property BottomPadding As Int16StylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property LeftPadding As Int16StylePropertyStructure = Nothing
  <InteropStructureProperty(False)>
  Public Property RightPadding As Int16StylePropertyStructure = Nothing
End Class
