Imports QuabeTor.Framework.Core

''' Contains info on a DatasourceObject.  The reason for this being a class
''' is to allow more flexibility if we ever want to enhance this structure.
'''
''' Note: See comments for DefinititionStructure regarding inheriting.
Public MustInherit Class DatasourceObjectTypeStructure
  Inherits EntityStructure

  <InteropStructureProperty(False)>
  Public Property Key As String = String.Empty
  <InteropStructureProperty(False)>
  Public Property Name As String = String.Empty

  ''' <summary>
  ''' Starts as an empty array rather than Nothing, so it can be enumerated without a null check.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property VisualizationReportElementTypeNames As String() = New String() {}

  ''' <summary>
  ''' ReadOnly fixes the collection instance; its contents can still be changed.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public ReadOnly Property Features As New InteropStructureCollection(Of DatasourceObjectTypeFeatureStructure)

  ''' <summary>
  ''' Linear scan of Features. Returns False when Features is empty; duplicate entries do not
  ''' matter.
  ''' </summary>
  Public Function SupportsFeature(pFeatureType As DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType) As Boolean
    For Each feature In Features
      If feature.Type = pFeatureType Then Return True
    Next
    Return False
  End Function

End Class
