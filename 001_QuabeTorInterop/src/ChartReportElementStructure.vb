''' <summary>
''' Describes a report chart as plain data: which datasource object feeds it, how it is scaled,
''' rendered, titled and cropped, and which extraction parameters apply.
''' </summary>
Public Class ChartReportElementStructure
  Inherits GraphicVisualizationReportElementStructure

  <InteropStructureProperty(False)>
  Public Property DatasourceObject As DatasourceObjectReferenceStructure = Nothing

  <InteropStructureProperty(False)>
  Public Property ScaleFactor As Decimal = 1

  <InteropStructureProperty(False)>
  Public Property Quality As GraphicQuality = GraphicQuality.Normal

  <InteropStructureProperty(False)>
  Public Property ShowTitle As Boolean = True


  ''' <summary>
  ''' Created up front, so cropping and extraction settings start as empty objects, not Nothing the
  ''' way DatasourceObject does.
  ''' </summary>
  <InteropStructureProperty(False)>
  Public Property CroppingSettings As New GraphicCroppingSettingsStructure

  <InteropStructureProperty(False)>
  Public Property ExtractionParametersCollection As New DatasourceObjectExtractionParametersCollectionStructure


End Class
