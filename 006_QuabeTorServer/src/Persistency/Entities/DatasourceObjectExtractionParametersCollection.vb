' Flattens the named values of every child extraction-parameter set into one list, keeping the
' order of the children.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
''' <summary>
''' A collection with extraction parameters.
''' </summary>
Friend Class DatasourceObjectExtractionParametersCollection
    Inherits ComponentEntity

    <ChildEntityList()>
    Friend ReadOnly Property ExtractionParameters As New EntityList(Of DatasourceObjectExtractionParameters)()

    Friend Function GetExtractionParameters() As IEnumerable(Of NamedValue)
        ' Collect extraction parameters
        Dim lExtractionParameters As New List(Of NamedValue)

        ' Collect parameters from each item
        For Each lExtractionParametersForMessageTemplate As DatasourceObjectExtractionParameters In ExtractionParameters
            ' Values are appended, not merged. A name present in several children appears several
            ' times, and an empty ExtractionParameters list yields an empty result.
            lExtractionParameters.AddRange(lExtractionParametersForMessageTemplate.GetExtractionParameters())
        Next

        ' Return results
        Return lExtractionParameters
    End Function
End Class
End Namespace
