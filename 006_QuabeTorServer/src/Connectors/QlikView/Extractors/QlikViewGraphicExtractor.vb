' Produces images of QlikView content at a requested width, height and zoom factor. An abstract
' base keeps the document connector and passes the object id, size, zoom, parameters and settings
' up to DatasourceObjectGraphicExtractor. Each concrete extractor's Extract builds a processor
' from that connector and the object id, then returns the processor's ExtractGraphic result. The
' sheet extractor uses SheetProcessor, and the default extractor uses SheetObjectProcessor.
Namespace Connectors.QlikView.Extractors

	''' <summary>
	''' Abstract base class introducing the connector for new extractors.
	''' </summary>
	Friend MustInherit Class QlikViewGraphicExtractor
		Inherits DatasourceObjectGraphicExtractor

		''' <summary>
		''' Only the constructor sets this field. Subclasses read it through DocumentConnector.
		''' </summary>
		Private _DocumentConnector As QlikViewDocumentConnector = Nothing
		Protected ReadOnly Property DocumentConnector As QlikViewDocumentConnector
			Get
				Return _DocumentConnector
			End Get
		End Property
		''' <summary>
		''' The base constructor gets every argument except the connector, which is kept only at
		''' this level.
		''' </summary>
		Friend Sub New(pDocumentConnector As QlikViewDocumentConnector, pObjectId As String, pIntendedWidth As Integer, pIntendedHeight As Integer, pZoomFactor As Decimal, pParameters As Data.NamedValueCollection, pSettings As Data.NamedValueCollection)
			MyBase.New(pObjectId, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, pSettings)
			_DocumentConnector = pDocumentConnector
		End Sub
	End Class

	''' <summary>
	''' Represents the extractor returning the intended image of a QlikView sheet.
	''' </summary>
	Friend Class QlikViewSheetGraphicExtractor
		Inherits QlikViewGraphicExtractor

		Friend Sub New(pDocumentConnector As QlikViewDocumentConnector, pObjectId As String, pIntendedWidth As Integer, pIntendedHeight As Integer, pZoomFactor As Decimal, pParameters As Data.NamedValueCollection, pSettings As Data.NamedValueCollection)
			MyBase.New(pDocumentConnector, pObjectId, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, pSettings)
		End Sub

		Friend Overrides Function Extract() As Object
			' Each call builds a new processor, so no processor state carries over between
			' extractions.
			With New QlikViewDocumentConnector.SheetProcessor(DocumentConnector, ObjectId)
				Return .ExtractGraphic(IntendedWidth, IntendedHeight, ZoomFactor)
			End With
		End Function

	End Class

	''' <summary>
	''' Represents the default extractor for a <see cref="Connectors.QlikView.QlikViewDocumentConnector"/> to retrieves the image of a QlikView object instance.
	''' </summary>
	Friend Class QlikViewDefaultGraphicExtractor
		Inherits QlikViewGraphicExtractor

		Friend Sub New(pDocumentConnector As QlikViewDocumentConnector, pObjectId As String, pIntendedWidth As Integer, pIntendedHeight As Integer, pZoomFactor As Decimal, pParameters As Data.NamedValueCollection, pSettings As Data.NamedValueCollection)
			MyBase.New(pDocumentConnector, pObjectId, pIntendedWidth, pIntendedHeight, pZoomFactor, pParameters, pSettings)
		End Sub

		Friend Overrides Function Extract() As Object
			' The flow matches the sheet extractor, but it goes through SheetObjectProcessor, and
			' the returned object is whatever ExtractGraphic yields.
			With New QlikViewDocumentConnector.SheetObjectProcessor(DocumentConnector, ObjectId)
				Return .ExtractGraphic(IntendedWidth, IntendedHeight, ZoomFactor)
			End With
		End Function

	End Class

End Namespace
