Namespace Data
''' <summary>
''' Provides code to convert images
''' </summary>
Friend Class ImageSupporter
#Region "Methods"
  ''' <summary>
  ''' Converts a byte array to an image
  ''' </summary>
  ''' <param name="pContent">The image to be converted</param>
  ''' <returns>The converted image</returns>
  Friend Shared Function ConvertToImage(ByVal pContent() As Byte) As Image
    ' The MemoryStream wraps the array and is disposed when this method returns. A Nothing array
    ' throws ArgumentNullException.
    Using Result As New System.IO.MemoryStream(pContent)
      Return ImageSupporter.ConvertToImage(Result)
    End Using
  End Function

  ''' <summary>
  ''' Converts a stream to an image
  ''' </summary>
  ''' <param name="pStream">The image to be converted</param>
  ''' <returns>The converted image</returns>
  Friend Shared Function ConvertToImage(ByVal pStream As System.IO.Stream) As Image
    ' Image.FromStream throws ArgumentException when the data is not a valid image.
    Return Image.FromStream(pStream)
  End Function

  ''' <summary>
  ''' Converts a byte array to an icon
  ''' </summary>
  ''' <param name="pContent">The image to be converted</param>
  ''' <returns>The converted image</returns>
  Friend Shared Function ConvertToIcon(ByVal pContent() As Byte) As Icon
    Using Result As New System.IO.MemoryStream(pContent)
      Return ImageSupporter.ConvertToIcon(Result)
    End Using
  End Function

  ''' <summary>
  ''' Converts a stream to an icon
  ''' </summary>
  ''' <param name="pStream">The image to be converted</param>
  ''' <returns>The converted image</returns>
  Friend Shared Function ConvertToIcon(ByVal pStream As System.IO.Stream) As Icon
    ' Invalid icon data makes the Icon constructor throw.
    Return New Icon(pStream)
  End Function
#End Region

End Class
End Namespace
