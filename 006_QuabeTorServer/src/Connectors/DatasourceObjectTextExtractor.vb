' Abstract extractor subclass whose only member forwards object id and settings to
' DatasourceObjectExtractor.
Namespace Connectors
  Friend MustInherit Class DatasourceObjectTextExtractor
    Inherits DatasourceObjectExtractor

#Region "Constructors"

    Friend Sub New(pObjectId As String, pSettings As Data.NamedValueCollection)
      MyBase.New(pObjectId, pSettings)
    End Sub

#End Region

  End Class
End Namespace
