' Decompresses an entire raw Deflate input into memory up front and returns a BinaryReader over
' the result. The constructor is private, so instances come only from the two factories.
Imports System.IO
Imports System.IO.Compression

Namespace Compression.Deflate
  Friend Class DeflateReader
    Inherits BinaryReader

#Region "Constructors"

    Private Sub New(ByVal pInputStream As Stream)
      MyBase.New(pInputStream)
    End Sub

#End Region

#Region "Functions - Shared"

    Friend Shared Function FromCompressedArray(ByVal pContent As Byte()) As DeflateReader
      ' Disposing this stream is harmless because every byte has already been copied out before
      ' the method returns.
      Using vMemoryStream As New MemoryStream(pContent)
        Return FromCompressedStream(vMemoryStream)
      End Using
    End Function

    Friend Shared Function FromCompressedStream(ByVal pCompressedStream As Stream) As DeflateReader

      Dim vMemoryStream As New MemoryStream

      ' Disposing the DeflateStream also closes pCompressedStream, because leaveOpen is not set,
      ' so callers lose their stream.
      Using vZipStream As New DeflateStream(pCompressedStream, CompressionMode.Decompress)
        vZipStream.CopyTo(vMemoryStream)
        ' Rewinding makes reads start at the first decompressed byte.
        vMemoryStream.Position = 0
      End Using

      Return New DeflateReader(vMemoryStream)

    End Function

#End Region

  End Class
End Namespace
