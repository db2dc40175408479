''' <summary>
''' An action that holds a datasource field reference and a collection of expression values. Four
''' flags default to False: inverting the filter, match filtering, removing the filter on an empty
''' list, and being optional. The values collection starts empty and cannot be replaced.
''' </summary>
Public Class FilterDatasourceFieldActionStructure
  Inherits ActionStructure

  <InteropStructureProperty(False)> Public Property DatasourceField As DatasourceFieldReferenceStructure = Nothing
  <InteropStructureProperty(False)> Public Property InvertFilter As Boolean = False
              <InteropStructureProperty(False)> Public Property PerformMatchFilter As Boolean = False
              <InteropStructureProperty(False)> Public Property RemoveFilterIfListIsEmpty As Boolean = False
              <InteropStructureProperty(False)> Public Property IsOptional As Boolean = False
  <InteropStructureProperty(False)> Public ReadOnly Property Values As InteropStructureCollection(Of ExpressionStructure) = New InteropStructureCollection(Of ExpressionStructure)

End Class
