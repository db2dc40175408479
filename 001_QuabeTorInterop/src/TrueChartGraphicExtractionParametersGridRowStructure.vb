''' <summary>
''' Describes a grid of extraction parameters as rows of cells, where each cell carries an empty
''' flag and a sub-chart id.
''' </summary>
Public Class TrueChartGraphicExtractionParametersGridRowStructure
    Inherits EntityStructure

    ''' <summary>
    ''' A read-only auto property with an initializer, so each row gets its own cell collection when
    ''' it is constructed.
    ''' </summary>
    <InteropStructureProperty(isWorkspaceScoped:=False)> ReadOnly Property Cells As New InteropStructureCollection(Of TrueChartGraphicExtractionParametersGridCellStructure)

End Class

''' <summary>
''' A new cell is marked not empty and has an empty SubChartId.
''' </summary>
Public Class TrueChartGraphicExtractionParametersGridCellStructure
    Inherits EntityStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property IsEmpty As Boolean
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property SubChartId As String

    Public Sub New()

        MyBase.New()

        Me.IsEmpty = False
        Me.SubChartId = String.Empty

    End Sub

End Class
