''' <summary>
''' Non-entity outcome record: status defaults to Aborted, start and end UTC times to
''' DateTime.MinValue, and two read-only collections, for log entries and created report documents,
''' are created per instance and filled in place.
''' </summary>
Public Class ExecutionResultStructure
    Inherits InteropStructure

#Region "Properties"

    <InteropStructureProperty(False)>
    Public Property Status() As ExecutionStatus = ExecutionStatus.Aborted

    <InteropStructureProperty(False)>
    Public Property StartDateTimeUtc() As DateTime = DateTime.MinValue

    <InteropStructureProperty(False)>
    Public Property EndDateTimeUtc() As DateTime = DateTime.MinValue

    <InteropStructureProperty(False)>
    Public ReadOnly Property LogEntries() As New InteropStructureCollection(Of ExecutionLogEntryStructure)()

    <InteropStructureProperty(False)>
    Public ReadOnly Property CreatedReportDocuments() As New InteropStructureCollection(Of ReportDocumentStructure)()

#End Region

End Class
