''' <summary>
''' A request to create a report document from a specification. It can also add the document to a
''' library, address it to a recipient user, or send it by e-mail with a custom subject and body.
''' Filters, variable values and actions can be supplied for this one request.
''' </summary>
Public Class CreateReportDocumentRequestStructure
  Inherits RequestStructure

  ''' <summary>
  ''' Typed as the abstract base, so either the datasource-object specification or the report
  ''' specification can be assigned.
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
  ''' Unlike the custom filters and variable values, this is created eagerly, so it starts as an
  ''' empty collection rather than Nothing, yet it can still be replaced.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property CustomActions As InteropStructureCollection(Of ActionStructure) = New InteropStructureCollection(Of ActionStructure)

End Class
