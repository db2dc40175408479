' Abstract base for datasource extractors: the constructor stores an object id and a settings
' collection, which subclasses read through protected properties when they implement Extract.
Namespace Connectors
	Friend MustInherit Class DatasourceObjectExtractor

		Private _ObjectId As String = String.Empty
		Private _Settings As Data.NamedValueCollection = Nothing

		Friend MustOverride Function Extract() As Object


		Protected ReadOnly Property ObjectId As String
			Get
				Return Me._ObjectId
			End Get
		End Property

		Protected ReadOnly Property Settings As Data.NamedValueCollection
			Get
				Return Me._Settings
			End Get
		End Property


		Friend Sub New(pObjectId As String, pSettings As Data.NamedValueCollection)
			Me._ObjectId = pObjectId
			Me._Settings = pSettings
		End Sub

	End Class
End Namespace
