''' <summary>
''' Two request types hold the inputs for producing report documents, both deriving from
''' RequestStructure with every property marked InteropStructureProperty(False). The first describes
''' a single document for one RecipientUser, with switches for adding it to the library and sending
''' it by e-mail. The second adds a Language, a cycle over a field value, a zip file name and e-mail
''' addresses. Both carry optional custom filters, variable values, actions and e-mail subject and
''' body expressions.
''' </summary>
Public Class CreateReportDocumentRequestStructure
  Inherits RequestStructure

  ''' <summary>
  ''' Object-typed properties start as Nothing, so a new request has no specification, document or
  ''' recipient until the caller assigns one.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property Specification As CreateReportDocumentSpecificationStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property ReportDocument As ReportDocumentStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property RecipientUser As UserStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property AddToLibrary As Boolean = False

  <InteropStructureProperty(False)>
  Public Property SendByEMail As Boolean = False

  <InteropStructureProperty(False)>
  Public Property CustomEMailMessageSubject As ExpressionStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property CustomEMailMessageBody As ExpressionStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property UseReportDocumentAsEMailMessageBody As Boolean = False


  <InteropStructureProperty(False)>
  Public Property CustomFilters As DatasourceFilterCollectionStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property CustomVariableValues As DatasourceVariableValueCollectionStructure = Nothing

  ''' <summary>
  ''' This CustomActions is settable, so a caller may replace the starting empty collection or set
  ''' it to Nothing, unlike the read-only one in the second class.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property CustomActions As InteropStructureCollection(Of ActionStructure) = New InteropStructureCollection(Of ActionStructure)

End Class

''' <summary>
''' Creates one document from a report, or one per value of CycleField when PerformCycle is set.
''' </summary>
Public Class CreateReportDocumentsRequestStructure
  Inherits RequestStructure

  <InteropStructureProperty(False)>
  Public Property Language As LanguageStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property Specification As CreateReportDocumentFromReportSpecificationStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property PerformCycle As Boolean = False

  <InteropStructureProperty(False)>
  Public Property CycleField As DatasourceFieldReferenceStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property FeedParameterWithCycleValue As Boolean = False

  <InteropStructureProperty(False)>
  Public Property CycleParameterName As String = String.Empty

  <InteropStructureProperty(False)>
  Public Property ZipFileName As String = String.Empty

  <InteropStructureProperty(False)>
  Public Property SendByEMail As Boolean = False

  ''' <summary>
  ''' Starts as an empty array rather than Nothing, so it can be enumerated without a null check
  ''' until reassigned.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property EMailAddresses As String() = New String() {}

  <InteropStructureProperty(False)>
  Public Property CustomEMailMessageSubject As ExpressionStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property CustomEMailMessageBody As ExpressionStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property CustomFilters As DatasourceFilterCollectionStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property CustomVariableValues As DatasourceVariableValueCollectionStructure = Nothing

  ''' <summary>
  ''' A read-only auto-property with New gets one collection per instance; callers add items to it
  ''' but cannot swap it out.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public ReadOnly Property CustomActions As New InteropStructureCollection(Of ActionStructure)

  ''' <summary>
  ''' Same per-instance, non-replaceable collection as CustomActions.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public ReadOnly Property ReportDocuments As New InteropStructureCollection(Of ReportDocumentStructure)

End Class
