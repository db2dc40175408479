' Abstract extractor base that forwards the object id and settings to DatasourceObjectExtractor
' and keeps a parameter collection for subclasses.
Imports QuabeTor.Server.Data

Namespace Connectors
    Friend MustInherit Class DatasourceObjectDataTableExtractor
        Inherits DatasourceObjectExtractor

        Private _Parameters As NamedValueCollection = Nothing
        Protected ReadOnly Property Parameters As NamedValueCollection
            Get
                Return _Parameters
            End Get
        End Property

        Friend Sub New(pObjectId As String, pParameters As NamedValueCollection, pSettings As NamedValueCollection)
            MyBase.New(pObjectId, pSettings)

            ' A Nothing argument becomes an empty collection, so subclasses can read Parameters
            ' without checking for Nothing.
            _Parameters = If(pParameters Is Nothing, New NamedValueCollection, pParameters)
        End Sub
    End Class
End Namespace
