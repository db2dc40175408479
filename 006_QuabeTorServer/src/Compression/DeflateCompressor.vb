' Deflate compressor used only through its shared CompressToStream helpers. Each helper creates a
' private instance and forwards to the Compressor base, which calls CreateCompressorStream back to
' wrap the output.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO

Namespace Compression

  Friend Class DeflateCompressor
    Inherits Compressor

#Region "Constructors / Destructors"

    Private Sub New()

    End Sub

#End Region

#Region "Methods"

    Friend Shared Sub CompressToStream(ByVal pInputStream As Stream, ByVal pOutputStream As Stream)

      Dim lCompressor As New DeflateCompressor

      lCompressor.Compress(pInputStream, pOutputStream)

    End Sub

    Friend Shared Function CompressToStream(ByVal pInputStream As Stream) As MemoryStream

      Dim lCompressor As New DeflateCompressor

      Return lCompressor.Compress(pInputStream)

    End Function

    ''' <summary>
    ''' The byte array is wrapped in a MemoryStream, and the base disposes that stream after copying
    ''' it.
    ''' </summary>
    Friend Shared Function CompressToStream(ByVal pInputData As Byte()) As MemoryStream

      Dim lCompressor As New DeflateCompressor

      Return lCompressor.Compress(New MemoryStream(pInputData))

    End Function

    Protected Overrides Function CreateCompressorStream(ByVal pOutputStream As Stream) As Stream

      ' With leaveOpen True, the caller's output survives disposal of the deflate stream, so the
      ' MemoryStream overload can rewind and return it.
      Return New System.IO.Compression.DeflateStream(pOutputStream, System.IO.Compression.CompressionLevel.Optimal, True)

    End Function

#End Region

  End Class

End Namespace
