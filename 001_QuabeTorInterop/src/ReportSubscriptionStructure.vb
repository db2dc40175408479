''' <summary>
''' Represents a subscription to a report.
''' </summary>
Public Class ReportSubscriptionStructure
    Inherits SubscriptionStructure

    ''' <summary>
    ''' A new subscription starts with no specification, custom filters or variable values.
    ''' AddToLibrary and SendByEMail are both off, so neither way of delivering the document is
    ''' enabled until one is set. Sending by e-mail also requires a single rendered document and
    ''' configured e-mail options.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Gets or sets the specification that describes the generation of the document.
    ''' Cannot include a individually set document title.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property Specification As CreateReportDocumentFromReportSpecificationStructure = Nothing

    ''' <summary>
    ''' Gets or sets the custom filters.
    ''' Possibly overwrites user filters with the same names. Filters that are not defined as parameter filters are ignored.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property CustomFilters As DatasourceFilterCollectionStructure = Nothing

    ''' <summary>
    ''' Gets or sets the custom variable values.
    ''' Possibly overwrites values that are defined by the user. Variables that are not defined as parameter variables are ignored.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property CustomVariableValues As DatasourceVariableValueCollectionStructure = Nothing

    ''' <summary>
    ''' Gets or sets whether the newly generated document should be added to the report library.
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property AddToLibrary As Boolean = False

    ''' <summary>
    ''' Gets or sets whether the newly generated document should be sent by e-mail (only possible if report is rendered into a single document and e-mail options are set up).
    ''' </summary>
    <InteropStructureProperty(False)>
    Public Property SendByEMail As Boolean = False
End Class
