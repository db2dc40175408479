''' <summary>
''' Holds extraction parameters of mixed subtypes; lookups and removals select entries by runtime
''' type.
''' </summary>
Public Class DatasourceObjectExtractionParametersCollectionStructure
    Inherits EntityStructure

#Region "Constructors"
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The extraction parameters.
    ''' </summary>
    ''' <value></value>
    <InteropStructurePropertyAttribute(False)>
    Public ReadOnly Property ExtractionParameters As New InteropStructureCollection(Of DatasourceObjectExtractionParametersStructure)
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns the first extraction parameters of the given type or Nothing.
    ''' </summary>
    Public Function GetExtractionParameters(Of T As DatasourceObjectExtractionParametersStructure)() As T
        ' Returns the earliest match in collection order. TypeOf also matches subclasses of T, and
        ' Nothing entries never match.
        For Each parameters As DatasourceObjectExtractionParametersStructure In ExtractionParameters
            If TypeOf parameters Is T Then
                Return DirectCast(parameters, T)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds the given extraction parameters.
    ''' </summary>
    Public Sub SetExtractionParameters(pParameters As DatasourceObjectExtractionParametersStructure)
        ' Appends without replacing, so an older entry of the same type is still returned first;
        ' call RemoveExtractionParameters first to replace one.
        ExtractionParameters.Add(pParameters)
    End Sub

    ''' <summary>
    ''' Removes all extraction parameters of the given type.
    ''' </summary>
    Public Sub RemoveExtractionParameters(Of T As DatasourceObjectExtractionParametersStructure)()
        ' Iterates over a snapshot copy so that removing from the live collection does not break
        ' the enumeration.
        For Each parameters As DatasourceObjectExtractionParametersStructure In ExtractionParameters.ToList()
            If TypeOf parameters Is T Then
                ExtractionParameters.Remove(parameters)
            End If
        Next
    End Sub
#End Region
End Class
