' Renders a chart report element by pulling a graphic from the datasource connector, then scaling
' and cropping it. The persisted settings feed CreateVisualization: the datasource object
' reference, scale factor, quality, title visibility, cropping and extraction parameters.
' CreateVisualization requests the graphic at the target size divided by ScaleFactor, resizes it
' back up by ScaleFactor, and then crops it with crop values scaled the same way. The constructor
' leaves DatasourceObject unset, and validation reports it as empty, so a reference must be
' assigned before the element can be rendered.
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation

Namespace Persistency.Entities
  Friend Class ChartReportElement
    Inherits GraphicVisualizationReportElement

#Region "Fields"

    ''' <summary>
    ''' Never reassigned in this class, so VisualizationType always reports Graphic.
    ''' </summary>
    Private _VisualizationType As VisualizationReportElementVisualizationType = VisualizationReportElementVisualizationType.Graphic
    Private _DatasourceObject As DatasourceObjectReference
    Private _ScaleFactor As Decimal
    Private _Quality As GraphicQuality
    Private _ShowTitle As Boolean
    Private _CroppingSettings As GraphicCroppingSettings
    Private _ExtractionParametersCollection As DatasourceObjectExtractionParametersCollection

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new instance of the <see cref="ChartReportElement"/> class.
    ''' </summary>
    Public Sub New()
      MyBase.New()
      ' Starts unset, which CollectValidationMessages reports as an empty property until a
      ' reference is assigned.
      Me.DatasourceObject = Nothing
      ' A factor of one makes the extraction size, the resize and the crop values all equal the
      ' requested ones.
      Me.ScaleFactor = Decimal.One
      Me.Quality = GraphicQuality.Normal
      Me.ShowTitle = True
      Me.CroppingSettings = New GraphicCroppingSettings()
      Me.ExtractionParametersCollection = New DatasourceObjectExtractionParametersCollection()
    End Sub

#End Region

#Region "Properties"

    Friend Overrides ReadOnly Property VisualizationType As VisualizationReportElement.VisualizationReportElementVisualizationType
      Get
        Return _VisualizationType
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the reference to the <see cref="DatasourceObjectReference"/> to be be visualized. 
    ''' </summary>
    ''' <value>A <see cref="DatasourceObjectReference"/> containg the references to <see cref="Datasource"/> and <see cref="DatasourceObject"/>.</value>
    ''' <remarks>Corresponds to the DatasourceObject property of the persisted object.</remarks>
    <EntityProperty()>
    Friend Property DatasourceObject As DatasourceObjectReference
      Get
        Return _DatasourceObject
      End Get
      Set(pValue As DatasourceObjectReference)
        _DatasourceObject = pValue
      End Set
    End Property

    ''' <summary>
    ''' Used as divisor before extraction and as multiplier afterwards in CreateVisualization, so a
    ''' value of zero makes Decimal division raise DivideByZeroException.
    ''' </summary>
    <EntityProperty()>
    Friend Property ScaleFactor As Decimal
      Get
        Return _ScaleFactor
      End Get
      Set(pValue As Decimal)
        _ScaleFactor = pValue
      End Set
    End Property

    ''' <summary>
    ''' Turned into the zoom factor passed to the connector by GetZoomFactor.
    ''' </summary>
    <EntityProperty()>
    Friend Property Quality As GraphicQuality
      Get
        Return _Quality
      End Get
      Set(pValue As GraphicQuality)
        _Quality = pValue
      End Set
    End Property

    <EntityProperty()>
    Friend Property ShowTitle As Boolean
      Get
        Return _ShowTitle
      End Get
      Set(pValue As Boolean)
        _ShowTitle = pValue
      End Set
    End Property

    <EntityProperty()>
    Friend Property CroppingSettings As GraphicCroppingSettings
      Get
        Return _CroppingSettings
      End Get
      Set(pValue As GraphicCroppingSettings)
        _CroppingSettings = pValue
      End Set
    End Property

    <EntityProperty()>
    Friend Property ExtractionParametersCollection As DatasourceObjectExtractionParametersCollection
      Get
        Return _ExtractionParametersCollection
      End Get
      Set(pValue As DatasourceObjectExtractionParametersCollection)
        _ExtractionParametersCollection = pValue
      End Set
    End Property

#End Region

#Region "Methods"

    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)

      MyBase.CollectValidationMessages(pResult)
      ' Adds its own empty-reference check after the base class checks; CreateVisualization reads
      ' DatasourceObject.Datasource and would fail on Nothing.
      If Me.DatasourceObject Is Nothing Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("DatasourceObject"))

    End Sub

    Protected Overrides Function CreateVisualization(pParameters As NamedValueCollection) As Object
      Dim lGraphic As Graphic = Nothing
      Dim lCroppingData As CroppingData = Nothing
      Dim extractionParameters As NamedValueCollection = Nothing

      ' Both Width and Height must be present before anything is extracted, so the 0 defaults used
      ' below are never reached for missing keys.
      If pParameters.ContainsValue("Width") = False Then
        Throw New Exception("A chart report element requires the parameter 'Width' to be set.")
      End If
      If pParameters.ContainsValue("Height") = False Then
        Throw New Exception("A chart report element requires the parameter 'Height' to be set.")
      End If

      extractionParameters = New NamedValueCollection
      extractionParameters.AddRange(Me.ExtractionParametersCollection.GetExtractionParameters)
      ' The graphic is extracted at the requested size divided by ScaleFactor, for example Width
      ' 801 with factor 2 gives 400.5, which Convert.ToInt32 rounds to the even value 400; the
      ' title mode follows ShowTitle.
      lGraphic = TaskExecutionContext.Current.GetDatasourceConnector(DatasourceObject.Datasource).ExtractGraphic(DatasourceObject.ObjectId,
                                                                                                                 Convert.ToInt32(New Decimal(pParameters.GetFirstValueAs(Of Integer)("Width", 0)) / Me.ScaleFactor),
                                                                                                                 Convert.ToInt32(New Decimal(pParameters.GetFirstValueAs(Of Integer)("Height", 0)) / Me.ScaleFactor),
                                                                                                                 GetZoomFactor(), If(Me.ShowTitle = True, DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode.Show, DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode.Hide), extractionParameters)
      ' Crop data is captured before resizing: Custom takes the stored values, Automatic asks the
      ' still unscaled graphic, and any other mode leaves it Nothing so the second Select skips
      ' cropping.
      Select Case Me.CroppingSettings.Mode
        Case GraphicCroppingMode.Custom
          lCroppingData = New CroppingData()
          lCroppingData.Top = CroppingSettings.CustomTopCrop
          lCroppingData.Bottom = CroppingSettings.CustomBottomCrop
          lCroppingData.Left = CroppingSettings.CustomLeftCrop
          lCroppingData.Right = CroppingSettings.CustomRightCrop
        Case GraphicCroppingMode.Automatic
          lCroppingData = lGraphic.GetCroppingData()
      End Select
      ' Scales the graphic back up, for example an intended width of 400 with factor 2 becomes
      ' 800, matching the requested width.
      lGraphic = lGraphic.GetResizedGraphic(Convert.ToInt32(New Decimal(lGraphic.IntendedWidth) * Me.ScaleFactor),
                                            Convert.ToInt32(New Decimal(lGraphic.IntendedHeight) * Me.ScaleFactor))
      Select Case Me.CroppingSettings.Mode
        Case GraphicCroppingMode.Custom, GraphicCroppingMode.Automatic
          ' Crop values refer to the unscaled graphic, so they are multiplied too: a top crop of
          ' 10 with factor 2 removes 20.
          lGraphic = lGraphic.GetCroppedGraphic(Convert.ToInt32(New Decimal(lCroppingData.Top) * Me.ScaleFactor),
                                                Convert.ToInt32(New Decimal(lCroppingData.Bottom) * Me.ScaleFactor),
                                                Convert.ToInt32(New Decimal(lCroppingData.Left) * Me.ScaleFactor),
                                                Convert.ToInt32(New Decimal(lCroppingData.Right) * Me.ScaleFactor))
      End Select
      Return lGraphic

    End Function

    ''' <summary>
    ''' Divides the enum's underlying value by 100, so an underlying value of 200 gives 2.0;
    ''' Convert.ToInt16 overflows for values outside the Int16 range.
    ''' </summary>
    Protected Function GetZoomFactor() As Decimal
      Return New Decimal(Convert.ToInt16(Me.Quality)) / 100
    End Function

    ''' <summary>
    ''' Returns the same reference as the property, which may still be Nothing.
    ''' </summary>
    Friend Overrides Function GetDatasourceObject() As DatasourceObjectReference
      Return Me.DatasourceObject
    End Function

#End Region

  End Class
End Namespace
