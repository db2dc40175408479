' Writes compressed with raw Deflate at the fastest level, leaving pOutputStream open after
' disposal.
Imports System.IO

Imports System.IO.Compression

Namespace Compression.Deflate
  Friend Class DeflateWriter
    Inherits BinaryWriter

#Region "Constructors"

    Friend Sub New(ByVal pOutputStream As Stream)
      MyBase.New(New DeflateStream(pOutputStream, CompressionLevel.Fastest, True))
    End Sub

#End Region

  End Class
End Namespace
