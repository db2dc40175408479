''' <summary>
''' A named global style that carries a data table cell style, unset by default.
''' </summary>
Public Class GlobalDataTableCellStyleStructure
  Inherits GlobalStyleStructure

  <InteropStructureProperty(False)> Public Property Style As DataTableCellStyleStructure = Nothing

End Class
