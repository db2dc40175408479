' Holds the persisted options for exporting a data table into an Excel workbook, on top of the
' shared data table export settings. Each entity property is stored with the entity, and the
' defaults write to a worksheet, overwrite existing rows, and leave every optional behaviour off.
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
    Friend Class MicrosoftExcelDataTableExportSettings
        Inherits DataTableExportSettings

        <EntityProperty()>
        Friend Property InsertionMode As MicrosoftExcelWorkbook.MicrosoftExcelWorkbookDataTableInsertionMode = MicrosoftExcelWorkbook.MicrosoftExcelWorkbookDataTableInsertionMode.WriteToWorksheet

        <EntityProperty()>
        Friend Property RowInsertionMode As MicrosoftExcelWorkbook.MicrosoftExcelWorkbookDataTableRowInsertionMode = MicrosoftExcelWorkbook.MicrosoftExcelWorkbookDataTableRowInsertionMode.Overwrite

        <EntityProperty()>
        Friend Property DeleteRowAbove As Boolean = False

        <EntityProperty()>
        Friend Property DeleteRowBelow As Boolean = False

        <EntityProperty()>
        Friend Property CreateHeaderFilter As Boolean = False

        <EntityProperty()>
        Friend Property SynchronizeCellInsertion As Boolean = False

        ''' <summary>
        ''' Nothing means no chart settings are stored with this export.
        ''' </summary>
        <EntityProperty()>
        Friend Property MsoChartSettings As MsoChartSettings = Nothing

        <EntityProperty()>
        Friend Property InterpretTextAsHtml As Boolean = False

    End Class
End Namespace
