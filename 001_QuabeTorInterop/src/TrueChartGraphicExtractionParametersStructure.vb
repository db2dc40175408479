Public Class TrueChartGraphicExtractionParametersStructure
    Inherits DatasourceObjectExtractionParametersStructure

    ''' <summary>
    ''' Members are numbered from 0 in declaration order and exchanged as a Byte. Add new modes at
    ''' the end so existing values keep their meaning.
    ''' </summary>
    Public Enum TrueChartGraphicExtractionMode As Byte
        ExtractFullChart
        ExtractSubChart
        ExtractCustomSubChartGrid
    End Enum

    Public Sub New()

    End Sub

    <InteropStructureProperty(False)>
    Public Property ExtractionMode As TrueChartGraphicExtractionMode = TrueChartGraphicExtractionMode.ExtractFullChart

    <InteropStructureProperty(False)>
    Public Property SubChartId As String = String.Empty

    <InteropStructureProperty(False)>
    Public ReadOnly Property GridRows As New InteropStructureCollection(Of TrueChartGraphicExtractionParametersGridRowStructure)() ' Das gefällt mir nicht so gut mit der Collection, aber es ist immerhin die einfachereGlösung
End Class
