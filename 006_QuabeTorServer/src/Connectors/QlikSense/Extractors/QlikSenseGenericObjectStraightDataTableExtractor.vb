Imports QuabeTor.Server.Connectors.QlikSense.Extractors.Processors
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Extensions

Namespace Connectors.QlikSense.Extractors

    ''' <summary>
    ''' Extracts straight hypercubes and applies post processing.
    ''' </summary>
    Friend Class QlikSenseGenericObjectStraightDataTableExtractor
        Inherits QlikSenseDataTableExtractor

        'CONSTRUCTOR
        Friend Sub New(ByVal pAppConnector As QlikSenseAppConnector,
                       ByVal pDatasourceObject As DatasourceObject,
                       ByVal pParameters As NamedValueCollection,
                       ByVal pSettings As NamedValueCollection)
            MyBase.New(pAppConnector, pDatasourceObject, pParameters, pSettings)
        End Sub

        'METODI ESTRATTORE DATI
        ''' <summary>
        ''' Extracts a straight hypercube as a ExtractedDataTable.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend NotOverridable Overrides Function Extract() As Object
            Dim lDataTable As DataTable = Nothing

            ' The processor is disposed when this block ends, so PostProcess must finish all its
            ' work with it here; only the DataTable outlives the Using.
            Using lProcessor As StraightHyperCubeProcessor = GetProcessor()
                'Extract the datatable.
                lDataTable = lProcessor.ExtractDataTable()

                'Post process the datatable.
                PostProcess(lDataTable, lProcessor)

                'Return the datatable as output.
                Extract = lDataTable
            End Using
        End Function

        ''' <summary>
        ''' Hook for subclasses. The base does nothing, so the table is returned exactly as the
        ''' processor built it.
        ''' </summary>
        Protected Overridable Sub PostProcess(ByVal pTable As DataTable, ByVal pProcessor As StraightHyperCubeProcessor)
        End Sub

        ''' <summary>
        ''' Subclasses override this to pass other processor options; the base uses the default
        ''' options.
        ''' </summary>
        Protected Overridable Function GetProcessor() As StraightHyperCubeProcessor
            'Return a new standard processor.
            GetProcessor = New StraightHyperCubeProcessor(AppConnector,
                                                          QlikSenseObject,
                                                          New StraightHyperCubeProcessor.StraightHyperCubeProcessorOptions)
        End Function
    End Class

End Namespace
