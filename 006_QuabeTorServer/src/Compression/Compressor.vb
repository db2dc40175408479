' Base for stream compressors: the two-stream Compress rewinds the input, copies it through a
' compressing stream supplied by the subclass into the output, and disposes the input; the
' one-stream form does this into a new MemoryStream rewound to its start.
Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO

Namespace Compression

  Friend MustInherit Class Compressor

#Region "Constructors / Destructors"

#End Region

#Region "Methods"

    Friend Overloads Sub Compress(ByVal pInputStream As Stream, ByVal pOutputStream As Stream)

      Using pInputStream
        pInputStream.Position = 0
        ' The compressing stream is disposed before Compress returns, which writes its final block
        ' to the output.
        Using lStream As Stream = CreateCompressorStream(pOutputStream)
          pInputStream.CopyTo(lStream)
        End Using
      End Using

    End Sub

    Friend Overloads Function Compress(ByVal pInputStream As Stream) As MemoryStream

      Dim lStream As New MemoryStream

      Compress(pInputStream, lStream)
      lStream.Position = 0

      Return lStream

    End Function

    Protected MustOverride Function CreateCompressorStream(ByVal pOutputStream As Stream) As Stream

#End Region

  End Class

End Namespace
