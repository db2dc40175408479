' Gathers the datasource object types by appending the results of twelve helper calls, in a fixed
' order, into one new list.
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense

    Partial Friend Class QlikSenseDatasourceObjectTypeProvider
        Inherits DatasourceObjectTypeProvider

        Friend Overrides Function GetObjectTypes() As IEnumerable(Of DatasourceObjectType)

            Dim hits = New List(Of DatasourceObjectType)()

            ' List order follows these calls, and entries repeated across helpers are kept.
            hits.AddRange(GetStockObjectTypes())
            hits.AddRange(GetClimberObjectTypes())
            hits.AddRange(GetLeapLyticsObjectTypes())
            hits.AddRange(GetNPGeoMapObjectTypes())
            hits.AddRange(GetSoevaObjectTypes())
            hits.AddRange(GetTrueChartObjectTypes())
            hits.AddRange(GetVizlibObjectTypes())
            hits.AddRange(GetExcelcioObjectTypes())
            hits.AddRange(GetInphinityObjectTypes())
            hits.AddRange(GetKs2ObjectTypes())
            hits.AddRange(GetAnyChartObjectTypes())
            hits.AddRange(GetVariousObjectTypes())

            ' Each call builds a fresh list, so nothing is cached between calls.
            Return hits
        End Function

    End Class

End Namespace
