''' <summary>
''' Extraction parameters for a TrueChart data table, selecting a sub-chart by identifier.
''' </summary>
Public Class TrueChartDataTableExtractionParametersStructure
    Inherits DatasourceObjectExtractionParametersStructure

    Public Sub New()

    End Sub

    <InteropStructureProperty(False)>
    Public Property SubChartId As String = String.Empty
End Class
