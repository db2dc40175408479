''' <summary>
''' Holds how a pivoted data table expands and merges its left and top dimensions, and whether rows
''' are indented.
''' </summary>
Public Class DataTablePivotSettingsStructure
  Inherits EntityStructure

  ''' <summary>
  ''' Each axis pairs an expand-all flag that defaults to True with an Integer expansion level that
  ''' defaults to 0.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property ExpandAllLeftDimensions As Boolean = True
  <InteropStructureProperty(False)>
  Public Property LeftDimensionExpansionLevel As Integer = 0

  <InteropStructureProperty(False)>
  Public Property ExpandAllTopDimensions As Boolean = True
  <InteropStructureProperty(False)>
  Public Property TopDimensionExpansionLevel As Integer = 0

  <InteropStructureProperty(False)>
  Public Property IndentRows As Boolean = False
  <InteropStructureProperty(False)>
  Public Property MergeLeftDimensions As Boolean = False
  ''' <summary>
  ''' Defaults to Middle, and the merge flags it sits beside both start False.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property MergedLeftDimensionVerticalAlignment As VerticalContentAlignment = VerticalContentAlignment.Middle
  <InteropStructureProperty(False)>
  Public Property MergeTopDimensions As Boolean = False
  <InteropStructureProperty(False)>
  Public Property MergedTopDimensionHorizontalAlignment As HorizontalContentAlignment = HorizontalContentAlignment.Centered

End Class
