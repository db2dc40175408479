' Holds the persisted options for exporting a data table into a Word document, on top of the
' shared data table export settings. The defaults create a new table, overwrite when an existing
' table is the target, and leave the layout, chart and HTML options off.
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
    Friend Class MicrosoftWordDataTableExportSettings
        Inherits DataTableExportSettings

        <EntityProperty()>
        Friend Property InsertionMode As MicrosoftWordDocument.MicrosoftWordDocumentDataTableInsertionMode = MicrosoftWordDocument.MicrosoftWordDocumentDataTableInsertionMode.CreateNewTable

        <EntityProperty()>
        Friend Property KeepRowsOnSamePage As Boolean = False

        <EntityProperty()>
        Friend Property FitToAvailableWidth As Boolean = False

        <EntityProperty()>
        Friend Property RepeatHeaderRowsOnPageBreak As Boolean = False

        ''' <summary>
        ''' Kept separately from InsertionMode, so both values are stored even when only one of them
        ''' matters for a given export.
        ''' </summary>
        <EntityProperty()>
        Friend Property ExistingTableInsertionMode As MicrosoftWordDocument.MicrosoftWordDocumentDataTableExistingTableInsertionMode = MicrosoftWordDocument.MicrosoftWordDocumentDataTableExistingTableInsertionMode.Overwrite

        <EntityProperty()>
        Friend Property MsoChartSettings As MsoChartSettings = Nothing

        <EntityProperty()>
        Friend Property InterpretTextAsHtml As Boolean = False

    End Class
End Namespace
