Imports System.Drawing
Imports Aspose.Html.Saving
Imports QuabeTor.Server.Io

Namespace Data

    ''' <summary>
    ''' Provides handy methods in the context of images.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ImageSupporter

        ''' <summary>
        ''' Loads the image located at the specified uniform resource identifier (URI).
        ''' </summary>
        ''' <param name="pUri">
        ''' The specified uniform resource identifier (URI) of the image to load.
        ''' </param>
        Friend Shared Function LoadImage(ByVal pUri As Uri) As Image

            ' Only the "file", "ftp", "http" and "https" schemes are handled, and any other scheme
            ' throws, so a new source needs its own branch here.
            Select Case pUri.Scheme
                Case "file"
                    ' This check exists to give a clearer message than the exception
                    ' Image.FromFile would throw. Note that GDI+ keeps the file locked for as long
                    ' as the returned image is alive.
                    If Not System.IO.File.Exists(pUri.LocalPath) Then
                        Throw New Exception("The image file '" & pUri.LocalPath & "' does not exist or cannot be accessed.")
                    Else
                        Return Image.FromFile(pUri.LocalPath)
                    End If
                Case "ftp", "http", "https"
                    ' The whole download is held in memory before it is decoded.
                    Using lMemory As New System.IO.MemoryStream(Network.NetworkSupporter.Download(pUri.ToString))
                        Return ConvertToImage(lMemory)

                    End Using
                Case Else
                    Throw New Exception("The URI scheme '" & pUri.Scheme & "' is not supported for loading images.")

            End Select

        End Function

        ''' <summary>
        ''' Converts a specified byte array into an image.
        ''' </summary>
        ''' <param name="pBytes">
        ''' The specified byte array.
        ''' </param>
        Friend Shared Function ConvertToImage(ByVal pBytes As Byte()) As Image

            ' The bytes are wrapped in a stream and decoded through the stream overload, which
            ' copies the result into a new Bitmap.
            Using lStream As New System.IO.MemoryStream(pBytes)
                Return ConvertToImage(lStream)
            End Using

        End Function

        ''' <summary>
        ''' Converts a specified Base64 string into an image.
        ''' </summary>
        ''' <param name="pString">
        ''' The specified Base64 string.
        ''' </param>
        Friend Shared Function ConvertBase64ToImage(ByVal pString As String) As Image

            ' The Base64 payload starts right after the ";base64," marker, which is 8 characters
            ' long. For example, "data:image/png;base64,iVBOR" has the marker at index 14, so
            ' decoding starts at index 22.
            Dim lStartIndex As Integer = pString.IndexOf(";base64,")
            If lStartIndex >= 0 Then lStartIndex += 8 Else lStartIndex = 0
            Return ConvertToImage(Convert.FromBase64String(pString.Substring(lStartIndex)))

        End Function

        ''' <summary>
        ''' Converts a specified stream into an image.
        ''' </summary>
        ''' <param name="pStream">
        ''' The specified stream.
        ''' </param>
        Friend Shared Function ConvertToImage(ByVal pStream As System.IO.Stream) As Image

            ' Copying into a new Bitmap makes the result independent of the stream, so callers may
            ' dispose the stream as soon as this returns.
            Using lDecoded As Image = Image.FromStream(pStream)
                Return New Bitmap(lDecoded)
            End Using

        End Function

        ''' <summary>
        ''' Converts a specified image into a byte array using the specified format.
        ''' </summary>
        ''' <param name="pImage">
        ''' The specified image.
        ''' </param>
        ''' <param name="pFormat">
        ''' The format of the byte array to return.
        ''' </param>
        Friend Shared Function ConvertToBytes(ByVal pImage As Image, ByVal pFormat As Imaging.ImageFormat) As Byte()

            ' ToArray copies the buffer, so the returned bytes stay valid after the stream is
            ' disposed.
            Using lStream As New System.IO.MemoryStream
                pImage.Save(lStream, pFormat)
                Return lStream.ToArray

            End Using

        End Function

        ''' <summary>
        ''' Converts a specified SVG file into an image. The conversion can fail since SVG files can be complex and may include various features and elements that might not be supported by the conversion library.
        ''' </summary>
        ''' <param name="pSvgFilePath">
        ''' The specified SVG file to convert.
        ''' </param>
        Friend Shared Function ConvertSvgToImage(ByVal pSvgFilePath As String) As Image

            Dim lImage As Image = Nothing
            Dim lSaveOptions As New ImageSaveOptions
            ' A GUID file name keeps concurrent conversions from writing to the same temporary
            ' file.
            Dim lTempFilePath As String = Runtime.RuntimeContext.TemporaryDataDirectoryPath & "\" & Guid.NewGuid.ToString & ".png"
            lSaveOptions.VerticalResolution = 384
            lSaveOptions.HorizontalResolution = 384

            Using lStreamProvider As New MemoryStreamProvider(lTempFilePath)
                Aspose.Html.Converters.Converter.ConvertSVG(pSvgFilePath, lSaveOptions, lStreamProvider)

            End Using

            ' The image is loaded from bytes rather than from the file, so it does not hold the
            ' file open and the file can be deleted below.
            lImage = ImageSupporter.ConvertToImage(System.IO.File.ReadAllBytes(lTempFilePath))

            Dim lGraphic As New Graphic(lImage, 1.0D)
            System.IO.File.Delete(lTempFilePath)
            Return lGraphic.GetCroppedGraphic.Image

        End Function

        ''' <summary>
        ''' Gets an image format from a specified file type.
        ''' </summary>
        ''' <param name="pFileType">
        ''' The specified file type.
        ''' </param>
        Friend Shared Function GetImageFormat(ByVal pFileType As FileType) As Imaging.ImageFormat

            ' Only BMP, JPEG and PNG are mapped. Every other file type throws.
            Select Case pFileType
                Case FileType.BmpImage : Return Imaging.ImageFormat.Bmp
                Case FileType.JpegImage : Return Imaging.ImageFormat.Jpeg
                Case FileType.PngImage : Return Imaging.ImageFormat.Png

                Case Else
                    Throw New Exception("An image format cannot be evaluated for file type '" & pFileType.ToString & "'.")

            End Select

        End Function

        ''' <summary>
        ''' Gets an array of supported image media types by .net.
        ''' </summary>
        Friend Shared Function GetSupportedMediaTypes() As String()

            ' This is a fixed list of formats that GDI+ can decode. Adding an entry here does not
            ' add a decoder.
            Return New String() {"image/bmp", "image/emf", "image/gif", "image/jpeg", "image/png", "image/tiff", "image/wmf"}

        End Function

    End Class

End Namespace
