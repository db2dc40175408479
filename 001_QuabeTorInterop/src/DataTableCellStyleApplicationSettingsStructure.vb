''' <summary>
''' Closes the generic style-application base over the data-table cell style and its global
''' counterpart, adding no members.
''' </summary>
Public Class DataTableCellStyleApplicationSettingsStructure
  Inherits StyleApplicationSettingsStructure(Of DataTableCellStyleStructure, GlobalDataTableCellStyleStructure)

End Class
