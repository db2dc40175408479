Namespace Persistency.Upgrading

  ''' <summary>
  ''' The stored values of the style application modes that Version3000004100Upgrader writes; they
  ''' match StyleApplicationSettings.StyleApplicationMode.
  ''' </summary>
  Friend Enum DataTableCellStyleApplicationMode As Byte
    DontUseStyles = 0
    UseReportSettings = 1
    UseCustomStyle = 2
    UseGlobalStyle = 3
  End Enum

  ''' <summary>
  ''' The stored values of the cell selectors that Version3000004100Upgrader writes; they match
  ''' TableReportElementDataTableCellSettings.TableReportElementDataTableCellSettingsCellSelector.
  ''' </summary>
  Friend Enum ReportElementTableDataCellSettingsSelector As Byte
    AllCells = 0
    SpecificCellTypes = 1
  End Enum

  ''' <summary>
  ''' The stored values of the exclusion behaviors that Version3000004100Upgrader writes.
  ''' </summary>
  Friend Enum AttachmentExclusionBehavior As Byte
    AllCellsToAttachments = 0
    CellsBetweenExclusionsToAttachments = 1
  End Enum

End Namespace
