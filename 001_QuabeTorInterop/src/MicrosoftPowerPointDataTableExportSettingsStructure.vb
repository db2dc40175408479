''' <summary>
''' Defines specialized export settings for the export of a report element as a data table into a Microsoft PowerPoint presentation
''' </summary>
Public Class MicrosoftPowerPointDataTableExportSettingsStructure
    Inherits DataTableExportSettingsStructure

    ''' <summary>
    ''' Unlike the Excel settings, this insertion defaults to CreateNewTable. No existing table
    ''' is targeted unless the mode is changed.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property InsertionMode() As MicrosoftPowerPointPresentationDataTableInsertionMode = MicrosoftPowerPointPresentationDataTableInsertionMode.CreateNewTable

    ''' <summary>
    ''' ExistingTableInsertionMode has its own default of Overwrite, independent of the
    ''' InsertionMode value.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property ExistingTableInsertionMode() As MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode = MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode.Overwrite

    ''' <summary>
    ''' Specifies chart settings
    ''' </summary>
    ''' <value>The chart related export settings</value>
    ''' <remarks>Chart are only supported in case column information should be merged to one entry</remarks>
    <InteropStructureProperty(False)> _
    Public Property MsoChartSettings() As MsoChartSettingsStructure = Nothing

End Class
