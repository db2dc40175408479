''' <summary>
''' Base structure for DatasourceStructure.
''' </summary>
Public MustInherit Class DatasourceStructure
  Inherits WorkspaceEntityStructure

  <InteropStructureProperty(False)>
  Public Property Name As String = String.Empty
  ''' <summary>
  ''' Currently implemented for InfoActive datasources.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property SetFilterBeforeRebuildingCache As Boolean = False
  ''' <summary>
  ''' Currently implemented for InfoActive datasources only.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property FilterFieldName As String = String.Empty
  ''' <summary>
  ''' Currently implemented for InfoActive datasources only.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property FilterValue As ExpressionStructure = Nothing

  ''' <summary>
  ''' Each concrete data source supplies the features it supports.
  ''' </summary>
  Public MustOverride Function GetFeatures() As DatasourceFeature()

  ''' <summary>
  ''' True only when every requested feature appears in GetFeatures, which is called once per check.
  ''' With no arguments it returns True.
  ''' </summary>
  Public Function HasFeatures(ParamArray pFeatures As DatasourceFeature()) As Boolean
    Dim lDatasourceFeatures = GetFeatures()
    For Each lFeature In pFeatures
      If Not lDatasourceFeatures.Contains(lFeature) Then Return False
    Next
    Return True
  End Function
End Class
