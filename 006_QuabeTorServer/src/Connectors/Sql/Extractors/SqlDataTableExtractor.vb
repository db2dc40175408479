' Binds one datasource object to the SQL connector that reads it. Extraction is then a single call
' that passes the object's id to the connector's table-or-view query.
Namespace Connectors.Sql.Extractors

    Friend Class SqlDataTableExtractor
        Inherits DatasourceObjectDataTableExtractor

#Region "Private Properties"

        Private _DatasourceObject As Persistency.Entities.DatasourceObject = Nothing
        Private _Connector As SqlConnector = Nothing

#End Region

#Region "Protected Properties"

        Protected ReadOnly Property DatasourceObject As Persistency.Entities.DatasourceObject
            Get
                Return _DatasourceObject
            End Get
        End Property

        Protected ReadOnly Property Connector As SqlConnector
            Get
                Return _Connector
            End Get
        End Property

#End Region

#Region "Constructors"

        Friend Sub New(pConnector As SqlConnector, pDatasourceObject As Persistency.Entities.DatasourceObject, pParameters As Data.NamedValueCollection, pSettings As Data.NamedValueCollection)
            ' ObjectId goes to the base constructor, and Extract reads it from there rather than
            ' from the stored object. A Nothing object throws here before anything is stored.
            MyBase.New(pDatasourceObject.ObjectId, pParameters, pSettings)
            _DatasourceObject = pDatasourceObject
            _Connector = pConnector
        End Sub

#End Region

#Region "Friend Methods"

        Friend Overrides Function Extract() As Object
            Return Connector.ExecuteTableOrViewQuery(ObjectId)
        End Function

#End Region

    End Class

End Namespace
