' A report element that loads an image either from a URI (local file, FTP, HTTP or HTTPS) or from
' an object in an S3 bucket, and returns it as a Graphic, optionally resized to the Width and
' Height parameters. Validation requires only the properties that belong to the chosen Source:
' SourceUri for Uri, or the bucket connection and remote path for AwsS3. The location expressions
' are evaluated only when CreateVisualization runs, and both source branches end in the same
' sizing step.
Imports System.IO
Imports Amazon
Imports Amazon.S3
Imports Amazon.S3.Transfer
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Network
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Namespace Persistency.Entities
  Friend Class ImageReportElement
    Inherits GraphicVisualizationReportElement

    ''' <summary>
    ''' No shown code reassigns this field, so VisualizationType always reports Graphic.
    ''' </summary>
    Private _VisualizationType As VisualizationReportElementVisualizationType = VisualizationReportElementVisualizationType.Graphic
    Friend Overrides ReadOnly Property VisualizationType As VisualizationReportElementVisualizationType
      Get
        Return _VisualizationType
      End Get
    End Property

#Region " Properties "

    Private _Source As ImageSource
    <EntityProperty()>
    Friend Property Source As ImageSource
      Get
        Return _Source
      End Get
      Set(value As ImageSource)
        _Source = value
      End Set
    End Property

    Private _SourceUri As Expression
    <EntityProperty()>
    Friend Property SourceUri As Expression
      Get
        Return _SourceUri
      End Get
      Set(value As Expression)
        _SourceUri = value
      End Set
    End Property

    Private _AwsS3BucketConnection As AwsS3BucketConnection
    <EntityProperty()>
    Friend Property AwsS3BucketConnection As AwsS3BucketConnection
      Get
        Return _AwsS3BucketConnection
      End Get
      Set(value As AwsS3BucketConnection)
        _AwsS3BucketConnection = value
      End Set
    End Property

    Private _AwsS3RemotePath As Expression
    <EntityProperty()>
    Friend Property AwsS3RemotePath As Expression
      Get
        Return _AwsS3RemotePath
      End Get
      Set(value As Expression)
        _AwsS3RemotePath = value
      End Set
    End Property

    Private _KeepOriginalSize As Boolean
    <EntityProperty()>
    Friend Property KeepOriginalSize As Boolean
      Get
        Return _KeepOriginalSize
      End Get
      Set(value As Boolean)
        _KeepOriginalSize = value
      End Set
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' With these defaults a new element uses the Uri source but has no SourceUri, so it fails
    ''' validation until a location is set.
    ''' </summary>
    Public Sub New()
      Me.Source = ImageSource.Uri
      Me.SourceUri = Nothing
      Me.AwsS3BucketConnection = Nothing
      Me.AwsS3RemotePath = Nothing
      Me.KeepOriginalSize = True
    End Sub

#End Region

#Region " CollectValidationMessages "

    ''' <summary>
    ''' Base messages are collected first. Only the properties of the active Source are checked, so
    ''' values left over from the other source are neither reported nor cleared.
    ''' </summary>
    Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
      MyBase.CollectValidationMessages(pResult)

      If Me.Source = ImageSource.Uri Then
        If Me.SourceUri Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(SourceUri)))
      End If

      If Me.Source = ImageSource.AwsS3 Then
        If Me.AwsS3BucketConnection Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(AwsS3BucketConnection)))
        If Me.AwsS3RemotePath Is Nothing Then pResult.AddValidationMessage(Me.CreatePropertyCannotBeEmptyValidationMessage(NameOf(AwsS3RemotePath)))
      End If
    End Sub

#End Region

#Region " GetCaption "

    ''' <summary>
    ''' The localized caption phrase for this entity type gets the element's Name as its single
    ''' argument.
    ''' </summary>
    Friend Overrides Function GetCaption() As Localization.LocalizableString
      Return New Localization.LocalizableString(Localization.LocalizationSupporter.GetEntityCaptionPhrase(Me.GetType), {Me.Name})
    End Function

#End Region

#Region " CreateVisualization "

    Protected Overrides Function CreateVisualization(pParameters As NamedValueCollection) As Object
      Dim lImage As Drawing.Image = Nothing
      Dim lResult As Object
      Dim lSourceUri As Uri = Nothing
      Dim lRegionEndpoint As RegionEndpoint = Nothing
      Dim lS3Config As AmazonS3Config = Nothing

      ' Width and Height must be present even when KeepOriginalSize is true and they go unused; a
      ' missing one throws before any image is loaded.
      If pParameters.ContainsValue("Width") = False Then Throw New Exception($"An image report element requires the parameter 'Width' to be set.")
      If pParameters.ContainsValue("Height") = False Then Throw New Exception($"An image report element requires the parameter 'Height' to be set.")

      If Me.Source = ImageSource.Uri Then
        ' The Uri constructor throws if the evaluated string is empty, relative or malformed, so a
        ' bad expression result fails here.
        lSourceUri = New Uri(CStr(Me.SourceUri.EvaluateScalar()))

        Select Case lSourceUri.Scheme
          Case "file"
            ' Checking first gives an error that names the path, instead of the more general
            ' exception Image.FromFile would raise.
            If File.Exists(lSourceUri.LocalPath) = False Then Throw New Exception($"The image file '{lSourceUri.LocalPath}' does not exist or cannot be accessed.")
            lImage = Drawing.Image.FromFile(lSourceUri.LocalPath)
          Case "ftp", "http", "https"
            ' The whole resource is downloaded into a byte array before conversion, and the memory
            ' stream is disposed once the image is built.
            Using lMemoryStream As New MemoryStream(NetworkSupporter.Download(lSourceUri.ToString))
              lImage = ImageSupporter.ConvertToImage(lMemoryStream)
            End Using
          Case Else
            Throw New Exception($"The URI scheme '{lSourceUri.Scheme}' is not supported for loading images.")
        End Select

        If Me.KeepOriginalSize Then
          lResult = New Graphic(lImage, 1D)
        Else
          ' The fallback of 0 matters only for an absent value, which the checks at the top
          ' already rule out.
          lResult = New Graphic(lImage, 1D).GetResizedGraphic(pParameters.GetFirstValueAs(Of Integer)("Width", 0), pParameters.GetFirstValueAs(Of Integer)("Height", 0))
        End If
      ElseIf Me.Source = ImageSource.AwsS3 Then
        ' The configured RegionEndpoint text is compared with each SDK region's system name (for
        ' example "eu-west-1"), and the first match is used.
        For Each lRegionTest In RegionEndpoint.EnumerableAllRegions
          If lRegionTest.SystemName = Me.AwsS3BucketConnection.RegionEndpoint Then
            lRegionEndpoint = lRegionTest
            Exit For
          End If
        Next

        ' If no known region matches, the same text is treated as a service URL, for example an
        ' S3-compatible endpoint. Path-style addressing puts the bucket name in the URL path
        ' rather than the host name.
        If lRegionEndpoint Is Nothing Then
          lS3Config = New AmazonS3Config
          lS3Config.ServiceURL = Me.AwsS3BucketConnection.RegionEndpoint
          lS3Config.ForcePathStyle = True
        End If

        ' lS3Config is set exactly when no region matched, so one of these two branches always
        ' runs.
        If lS3Config Is Nothing Then
          Using lTransferUtility = New TransferUtility(Me.AwsS3BucketConnection.AccessKeyId, Me.AwsS3BucketConnection.SecretAccessKey.PlainText, lRegionEndpoint)
            ' The object key comes from evaluating AwsS3RemotePath, and the stream is read fully
            ' into an image before it and the utility are disposed.
            Using lStream = lTransferUtility.OpenStream(Me.AwsS3BucketConnection.BucketName, Me.AwsS3RemotePath.EvaluateScalar(Of String))
              lImage = ImageSupporter.ConvertToImage(lStream)
            End Using
          End Using
        Else
          Using lAmazonS3Client = New AmazonS3Client(Me.AwsS3BucketConnection.AccessKeyId, Me.AwsS3BucketConnection.SecretAccessKey.PlainText, lS3Config)
            Using lTransferUtility = New TransferUtility(lAmazonS3Client)
              Using lStream = lTransferUtility.OpenStream(Me.AwsS3BucketConnection.BucketName, Me.AwsS3RemotePath.EvaluateScalar(Of String))
                lImage = ImageSupporter.ConvertToImage(lStream)
              End Using
            End Using
          End Using
        End If

        ' This is the same sizing rule as the Uri branch, so both sources treat KeepOriginalSize
        ' identically.
        If Me.KeepOriginalSize Then
          lResult = New Graphic(lImage, 1D)
        Else
          lResult = New Graphic(lImage, 1D).GetResizedGraphic(pParameters.GetFirstValueAs(Of Integer)("Width", 0), pParameters.GetFirstValueAs(Of Integer)("Height", 0))
        End If
      Else
        ' Reached for any Source value other than Uri and AwsS3.
        Throw New Exception($"The image source '{Me.Source.ToString}' is not supported.")
      End If

      Return lResult
    End Function

#End Region

#Region " GetDatasourceObject "

    ''' <summary>
    ''' Returning Nothing means this element reports no datasource object.
    ''' </summary>
    Friend Overrides Function GetDatasourceObject() As Entities.DatasourceObjectReference
      Return Nothing
    End Function

#End Region

  End Class
End Namespace
