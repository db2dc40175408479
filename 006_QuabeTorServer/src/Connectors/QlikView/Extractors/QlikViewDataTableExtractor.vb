Namespace Connectors.QlikView.Extractors

	''' <summary>
	''' Abstract base class introducing the connector for new extractors.
	''' </summary>
	Friend MustInherit Class QlikViewDataTableExtractor
		Inherits DatasourceObjectDataTableExtractor

		Private _DocumentConnector As QlikViewDocumentConnector = Nothing
		Protected ReadOnly Property DocumentConnector As QlikViewDocumentConnector
			Get
				Return _DocumentConnector
			End Get
		End Property
		''' <summary>
		''' The connector is only stored here and is not checked for Nothing. Subclasses reach it
		''' through DocumentConnector.
		''' </summary>
		Friend Sub New(pDocumentConnector As QlikViewDocumentConnector, pObjectId As String, pParameters As Data.NamedValueCollection, pSettings As Data.NamedValueCollection)
			MyBase.New(pObjectId, pParameters, pSettings)
			_DocumentConnector = pDocumentConnector
		End Sub
	End Class

	''' <summary>
	''' Represents the extractor returning the default data table of a QlikView object instance.
	''' </summary>
	Friend Class QlikViewDefaultDataTableExtractor
		Inherits QlikViewDataTableExtractor

		Friend Sub New(pDocumentConnector As QlikViewDocumentConnector, pObjectId As String, pParameters As Data.NamedValueCollection, pSettings As Data.NamedValueCollection)
			MyBase.New(pDocumentConnector, pObjectId, pParameters, pSettings)
		End Sub

		''' <summary>
		''' Returns a <see cref="System.Data.DataTable"/> object containing the extracted data.
		''' </summary>
		Friend Overrides Function Extract() As Object
			' A new processor is created on every call, so repeated extractions share no processor
			' state. The result is returned as Object.
			With New QlikViewDocumentConnector.SheetObjectProcessor(DocumentConnector, ObjectId)
				Return .ExtractDataTable
			End With
		End Function
	End Class

End Namespace
