''' <summary>
''' Abstract base for export settings that adds no members to EntityStructure.
''' </summary>
Public MustInherit Class DataTableExportSettingsStructure
  Inherits EntityStructure

End Class
