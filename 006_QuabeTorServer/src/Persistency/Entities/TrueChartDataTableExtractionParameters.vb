' Extraction parameters for a chart datasource object that pick which sub-chart supplies table
' data, by storing that sub-chart's id.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class TrueChartDataTableExtractionParameters
    Inherits DatasourceObjectExtractionParameters

#Region "Properties"

#Region "Persisted"

#Region "SubChartId"
    <EntityProperty()>
    Friend Property SubChartId As String = String.Empty
#End Region

#End Region

#Region "Not Persisted"

#End Region

#End Region

    ''' <summary>
    ''' Returns exactly one named value whose list holds SubChartId, even when the id is empty.
    ''' </summary>
    Friend Overrides Function GetExtractionParameters() As IEnumerable(Of Data.NamedValue)
      Dim lResult As New List(Of Data.NamedValue)
      lResult.Add(New Data.NamedValue("TrueChart_SubChartId", New Server.Collections.ObjectList(SubChartId)))
      Return lResult
    End Function

  End Class
End Namespace
