''' <summary>
''' Represents a report.
''' </summary>
Public MustInherit Class ReportStructure
    Inherits WorkspaceEntityStructure

    ''' <summary>
    ''' Each concrete report type lists the output file types it can render. The returned sequence
    ''' is the full set, and an empty one leaves no file type available for the report.
    ''' </summary>
    Public MustOverride Function GetSupportedFileTypes() As IEnumerable(Of FileType)

    ''' <summary>
    ''' This is protected, so only concrete report types can be created. A new report has no
    ''' description, title expression or condition. Time based library expiration is off, with a
    ''' maximum document age of 365 days ready for when it is activated.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Gets or sets the unique name of the report.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property Name As String = String.Empty

    ''' <summary>
    ''' Gets or sets an optional short description of the report.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property Description As String = String.Empty

    ''' <summary>
    ''' Gets or sets an optional expression to define the output report document's title.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property DocumentTitle As ExpressionStructure = Nothing

    ''' <summary>
    ''' Gets or sets an optional filter expression that defines a condition under which the report can be executed.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property Condition As ExpressionStructure = Nothing

    ''' <summary>
    ''' Gets or sets whether time based expiration of report documents added to the library is activated.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property ActivateTimeBasedLibraryReportDocumentExpiration As Boolean = False

    ''' <summary>
    ''' Gets or sets when report documents added to the library are considered to be expired (due to too high age).
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property MaximumLibraryReportDocumentAge As TimeSpan = TimeSpan.FromDays(365)

    ''' <summary>
    ''' Gets the list of parameters used by the report.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public ReadOnly Property Parameters As New InteropStructureCollection(Of ParameterStructure)()

    ''' <summary>
    ''' Gets the list of local modules available in the report.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public ReadOnly Property Modules As New InteropStructureCollection(Of LocalModuleStructure)()

    ''' <summary>
    ''' Gets the list of actions to be executed before the start of the reporting output.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public ReadOnly Property PreparationActions As New InteropStructureCollection(Of ActionStructure)()

    ''' <summary>
    ''' Gets the document tags of the report.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public ReadOnly Property DocumentTags As New InteropStructureCollection(Of ExpressionStructure)()
End Class
