''' <summary>
''' Defines specialized export settings for the export of a report element as a data table into a Microsoft Excel workbook
''' </summary>
Public Class MicrosoftExcelDataTableExportSettingsStructure
    Inherits DataTableExportSettingsStructure

    ''' <summary>
    ''' Each format-specific settings class declares InsertionMode with its own enum type. Here
    ''' a new instance writes to a worksheet unless another mode is set.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property InsertionMode() As MicrosoftExcelWorkbookDataTableInsertionMode = MicrosoftExcelWorkbookDataTableInsertionMode.WriteToWorksheet

    ''' <summary>
    ''' RowInsertionMode starts as Overwrite and is kept separate from InsertionMode.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property RowInsertionMode() As MicrosoftExcelWorkbookDataTableRowInsertionMode = MicrosoftExcelWorkbookDataTableRowInsertionMode.Overwrite

    ''' <summary>
    ''' DeleteRowAbove and DeleteRowBelow are independent flags. Both default to False, so a new
    ''' instance enables neither.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property DeleteRowAbove() As Boolean = False

    <InteropStructureProperty(False)> _
    Public Property DeleteRowBelow() As Boolean = False

    ''' <summary>
    ''' CreateHeaderFilter and SynchronizeCellInsertion also default to False, so every Boolean
    ''' option in this class is off until set.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property CreateHeaderFilter() As Boolean = False

    <InteropStructureProperty(False)> _
    Public Property SynchronizeCellInsertion() As Boolean = False

    ''' <summary>
    ''' Specifies chart settings
    ''' </summary>
    ''' <value>The chart related export settings</value>
    ''' <remarks>Chart are only supported in case column information should be merged to one entry</remarks>
    <InteropStructureProperty(False)> _
    Public Property MsoChartSettings() As MsoChartSettingsStructure = Nothing

    ''' <summary>
    ''' Specifies if we should treat text as html instead of text encode or just clear text
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property InterpretTextAsHtml() As Boolean = False

End Class
