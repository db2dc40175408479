' Adds sizing, zoom and title handling to the datasource extractor base for graphic output. The
' constructor passes the id and settings to the base, stores width, height and zoom as given, and
' reads a title mode from the parameters. Subclasses still supply Extract.
Imports QuabeTor.Server.Data

Namespace Connectors
	Friend MustInherit Class DatasourceObjectGraphicExtractor
		Inherits Connectors.DatasourceObjectExtractor


		''' <summary>
		''' MinValue is only an initial marker, because the constructor always overwrites all three.
		''' </summary>
		Private _IntendedWidth As Integer = Integer.MinValue
		Private _IntendedHeight As Integer = Integer.MinValue
		Private _ZoomFactor As Decimal = Decimal.MinValue
		Private _TitleExtractionMode As DatasourceObjectTitleExtractionMode = DatasourceObjectTitleExtractionMode.KeepOriginal


		Friend ReadOnly Property IntendedWidth As Integer
			Get
				Return Me._IntendedWidth
			End Get
		End Property

		Friend ReadOnly Property IntendedHeight As Integer
			Get
				Return Me._IntendedHeight
			End Get
		End Property

		Friend ReadOnly Property ZoomFactor As Decimal
			Get
				Return Me._ZoomFactor
			End Get
		End Property

		Protected ReadOnly Property TitleExtractionMode As DatasourceObjectTitleExtractionMode
			Get
				Return Me._TitleExtractionMode
			End Get
		End Property


		Friend Sub New(pObjectId As String, pIntendedWidth As Integer, pIntendedHeight As Integer, pZoomFactor As Decimal,
									 pParameters As NamedValueCollection, pSettings As NamedValueCollection)

			MyBase.New(pObjectId, pSettings)

			Me._IntendedWidth = pIntendedWidth
			Me._IntendedHeight = pIntendedHeight
			Me._ZoomFactor = pZoomFactor

			' The mode is read only when ContainsValue reports the entry. Otherwise KeepOriginal
			' stays, which is also the fallback passed to GetFirstValueAs.
			If pParameters.ContainsValue("TitleExtractionMode") = True Then
				Me._TitleExtractionMode = pParameters.GetFirstValueAs("TitleExtractionMode", DatasourceObjectTitleExtractionMode.KeepOriginal)
			End If

		End Sub


		Friend Enum DatasourceObjectTitleExtractionMode As Byte
			KeepOriginal = 0
			Show = 1
			Hide = 2
		End Enum

	End Class
End Namespace
