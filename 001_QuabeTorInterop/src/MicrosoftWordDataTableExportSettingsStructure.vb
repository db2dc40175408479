''' <summary>
''' Defines specialized export settings for the export of a report element as a data table into a Microsoft Word document
''' </summary>
Public Class MicrosoftWordDataTableExportSettingsStructure
    Inherits DataTableExportSettingsStructure

    ''' <summary>
    ''' Defaults to CreateNewTable, as for PowerPoint, and ExistingTableInsertionMode below
    ''' likewise defaults to Overwrite. The layout options KeepRowsOnSamePage,
    ''' FitToAvailableWidth and RepeatHeaderRowsOnPageBreak all default to False, so a new
    ''' instance applies none of them. Unlike PowerPoint, this class also has
    ''' InterpretTextAsHtml, which only the Excel settings share.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property InsertionMode() As MicrosoftWordDocumentDataTableInsertionMode = MicrosoftWordDocumentDataTableInsertionMode.CreateNewTable

    ''' <summary>
    ''' Specifies if rows should be kept on the same page or not
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property KeepRowsOnSamePage() As Boolean = False

    ''' <summary>
    ''' Specifies if the table should fit to the current available page width
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property FitToAvailableWidth() As Boolean = False

    ''' <summary>
    ''' Specifies if the header rows should be repeated on a page break
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property RepeatHeaderRowsOnPageBreak() As Boolean = False

    ''' <summary>
    ''' Specifies how existing table should be exported
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property ExistingTableInsertionMode() As MicrosoftWordDocumentDataTableExistingTableInsertionMode = MicrosoftWordDocumentDataTableExistingTableInsertionMode.Overwrite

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
