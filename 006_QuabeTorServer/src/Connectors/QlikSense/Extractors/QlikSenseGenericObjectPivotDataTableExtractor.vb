' Turns a Qlik Sense object's pivot hypercube into a DataTable by handing it to a
' PivotHyperCubeProcessor and returning the table it builds. Expansion options come from the
' request parameters only when the datasource object type supports pivot expansion settings;
' otherwise the processor gets default options. Subclasses can supply an expansion evaluator and
' adjust the finished table, while Extract itself stays fixed.
Imports System.Drawing
Imports Qlik.Sense.Client.Visualizations
Imports QuabeTor.Server.Connectors.QlikSense.Extractors.Processors
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities

Namespace Connectors.QlikSense.Extractors

  Friend Class QlikSenseGenericObjectPivotDataTableExtractor
    Inherits QlikSenseDataTableExtractor


    Friend Sub New(ByVal pAppConnector As QlikSenseAppConnector,
                   ByVal pDatasourceObject As DatasourceObject,
                   ByVal pParameters As NamedValueCollection,
                   ByVal pSettings As NamedValueCollection)

      MyBase.New(pAppConnector, pDatasourceObject, pParameters, pSettings)

    End Sub


    ''' <summary>
    ''' Sealed, so derived extractors change behaviour only through GetDimensionExpansionEvaluator
    ''' and PostProcess.
    ''' </summary>
    Friend NotOverridable Overrides Function Extract() As Object

      Dim lDataTable As DataTable = Nothing

      Dim lProcessorOptions As PivotHyperCubeProcessor.PivotHyperCubeProcessorOptions = Nothing
      ' A missing parameter falls back to its default here, so left and top dimensions are then
      ' fully expanded with level 0.
      If DatasourceObject.Type.SupportsFeature(DatasourceObjectTypeFeature.DatasourceObjectTypeFeatureType.AcceptsDataTablePivotExpansionSettings) Then
        lProcessorOptions = New PivotHyperCubeProcessor.PivotHyperCubeProcessorOptions(Parameters.GetFirstValueAs(Of Boolean)("ExpandAllLeftDimensions", True),
                                                                                       Parameters.GetFirstValueAs(Of Integer)("LeftDimensionExpansionLevel", 0),
                                                                                       Parameters.GetFirstValueAs(Of Boolean)("ExpandAllTopDimensions", True),
                                                                                       Parameters.GetFirstValueAs(Of Integer)("TopDimensionExpansionLevel", 0),
                                                                                       GetDimensionExpansionEvaluator(),
                                                                                       Color.FromArgb(89, 89, 89),
                                                                                       Color.FromArgb(89, 89, 89))
      Else
        lProcessorOptions = New PivotHyperCubeProcessor.PivotHyperCubeProcessorOptions()
      End If

      ' PostProcess runs inside the Using block, so overrides can still query the processor; it is
      ' disposed as Return leaves the block.
      Using lProcessor As New PivotHyperCubeProcessor(AppConnector, QlikSenseObject, lProcessorOptions)
        lDataTable = lProcessor.ExtractDataTable()

        PostProcess(lDataTable, lProcessor)

        Return lDataTable
      End Using

    End Function


    Protected Overridable Sub PostProcess(ByVal pTable As DataTable, ByVal pProcessor As PivotHyperCubeProcessor)

    End Sub


    ''' <summary>
    ''' Only consulted in the feature-supported branch above; the base returns Nothing.
    ''' </summary>
    Protected Overridable Function GetDimensionExpansionEvaluator() As Func(Of Integer, Double, Boolean)

      Return Nothing

    End Function


  End Class

End Namespace
