''' <summary>
''' Image report settings made of a datasource object reference plus a size and a scale factor.
''' After the base constructor runs, the size defaults to 400 by 400 and the scale to 1.
''' </summary>
Public Class ImageReportStructure
    Inherits ReportStructure

    <InteropStructureProperty(isWorkspaceScoped:=False)> Property DatasourceObject As DatasourceObjectReferenceStructure
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Width As Integer
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property Height As Integer
    <InteropStructureProperty(isWorkspaceScoped:=False)> Property ScaleFactor As Decimal

    Public Sub New()

        MyBase.New()

        Me.DatasourceObject = Nothing
        Me.Width = 400
        Me.Height = 400
        Me.ScaleFactor = 1

    End Sub

    ''' <summary>
    ''' Restricts this report to PNG, BMP and JPEG output; the array literal is returned as an
    ''' IEnumerable.
    ''' </summary>
    Public Overrides Function GetSupportedFileTypes() As System.Collections.Generic.IEnumerable(Of FileType)

        Return {FileType.PngImage, FileType.BmpImage, FileType.JpegImage}

    End Function

End Class
