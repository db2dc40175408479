' A report that renders one datasource object as an image file. CreateReportDocument asks the
' current task's connector for the object's graphic at a size divided by ScaleFactor. It then
' resizes the graphic to Width by Height and encodes it in the requested format. Finally it wraps
' the bytes, the current report parameter values and the expiry time in a ReportDocument.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Model
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Persistency.Entities
Friend Class ImageReport
    Inherits Report

    <EntityProperty()>
    Friend Property DatasourceObject As DatasourceObjectReference = Nothing

    <EntityProperty()>
    Friend Property Width As Integer = 400

    <EntityProperty()>
    Friend Property Height As Integer = 400

    ''' <summary>
    ''' Divides Width and Height to get the extraction size, so it must be nonzero. For example,
    ''' Width 400 with ScaleFactor 2 extracts at 200 pixels, and the result is then resized back to
    ''' 400. CInt rounds halves to even, so 401 / 2 = 200.5 becomes 200.
    ''' </summary>
    <EntityProperty()>
    Friend Property ScaleFactor As Decimal = 1D

    Friend Overrides Function GetDefaultFileType() As FileType
        Return FileType.PngImage
    End Function

    ''' <summary>
    ''' Must match the Select Case in CreateReportDocument, which maps only these three types to an
    ''' ImageFormat.
    ''' </summary>
    Friend Overrides Function GetSupportedFileTypes() As IEnumerable(Of FileType)
        Return New FileType() {FileType.PngImage, FileType.BmpImage, FileType.JpegImage}
    End Function

    Protected Overrides Function CreateReportDocument(pFileType As FileType,
                                                      pTitle As String) As ReportDocument
        ' Elements
        Dim lImage As Image = Nothing
        Dim lImageFormat As ImageFormat = Nothing

        ' Extract image
        lImage = TaskExecutionContext.Current.GetDatasourceConnector(DatasourceObject.Datasource).ExtractGraphic(DatasourceObject.ObjectId,
                                                                                                                 CInt(Width / ScaleFactor),
                                                                                                                 CInt(Height / ScaleFactor),
                                                                                                                 1D,
                                                                                                                 Connectors.DatasourceObjectGraphicExtractor.DatasourceObjectTitleExtractionMode.Show,
                                                                                                                 New NamedValueCollection()).GetResizedGraphic(Width,
                                                                                                                                                               Height).Image

        ' Set image format
        Select Case pFileType
            ' The chosen ImageFormat decides how ConvertToBytes encodes the resized image.
            Case FileType.PngImage : lImageFormat = ImageFormat.Png
            Case FileType.BmpImage : lImageFormat = ImageFormat.Bmp
            Case FileType.JpegImage : lImageFormat = ImageFormat.Jpeg
        End Select

        ' Return report document
        Return New ReportDocument(Me,
                                  pTitle,
                                  pFileType,
                                  ImageSupporter.ConvertToBytes(lImage,
                                                                lImageFormat),
                                  TaskExecutionContext.Current.GetReportParameterValues(),
                                  GetEffectiveReportDocumentExpirationDateTimeUtc())
    End Function
End Class
End Namespace
