''' <summary>
''' A graphic report element holding image source settings: a Source value that defaults to Uri, a
''' URI expression, an AWS S3 bucket connection with a remote-path expression, and a
''' KeepOriginalSize flag that defaults to False.
''' </summary>
Public Class ImageReportElementStructure
  Inherits GraphicVisualizationReportElementStructure

  <InteropStructureProperty(False)> Public Property Source As ImageSource = ImageSource.Uri
  <InteropStructureProperty(False)> Public Property SourceUri As ExpressionStructure = Nothing
  <InteropStructureProperty(False)> Public Property AwsS3BucketConnection As AwsS3BucketConnectionStructure = Nothing
  <InteropStructureProperty(False)> Public Property AwsS3RemotePath As ExpressionStructure = Nothing
  <InteropStructureProperty(False)> Public Property KeepOriginalSize As Boolean = False

End Class
