Imports Aspose.Html.IO

Namespace Io
  ''' <summary>
  ''' Represents a stream provider that will write to memory.
  ''' This stream provider does not allow output generation for
  ''' multiple pages (as in AF2.27) since that is not supported
  ''' by any file type at this time.
  ''' NOTE: This class is more of a test mechanism to avoid the Aspose
  ''' issue of locking documents on the disk and consuming handles.
  ''' </summary>
  Friend Class MemoryStreamProvider
    Implements ICreateStreamProvider, IDisposable

#Region " Instance "

#Region " Declarations "

    Private ReadOnly Property FilePath As String = String.Empty
    Private ReadOnly Property Streams As New List(Of System.IO.Stream)

#End Region

#Region " Constructors "

    Friend Sub New(pFilePath As String)
      MyBase.New
      Me.FilePath = pFilePath
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Each call adds a new MemoryStream. Every stream stays in Streams until Dispose, so the
    ''' provider owns all of them.
    ''' </summary>
    Friend Function GetStream(pName As String, pExtension As String) As System.IO.Stream Implements ICreateStreamProvider.GetStream
      Me.Streams.Add(New System.IO.MemoryStream)
      Return Me.Streams.Last()
    End Function

    ''' <summary>
    ''' The page number is ignored, so no separate per-page output is produced.
    ''' </summary>
    Friend Function GetStream(pName As String, pExtension As String, pPage As Integer) As System.IO.Stream Implements ICreateStreamProvider.GetStream
      Me.Streams.Add(New System.IO.MemoryStream)
      Return Me.Streams.Last()
    End Function

    ''' <summary>
    ''' Only the first stream's bytes reach FilePath, whichever stream is released. The file is
    ''' written before the released stream is disposed.
    ''' </summary>
    Friend Sub ReleaseStream(pStream As System.IO.Stream) Implements ICreateStreamProvider.ReleaseStream
      Me.SaveAs()
      pStream.Dispose()
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
      For Each stream In Me.Streams
        stream.Dispose()
      Next
    End Sub

    Private Sub SaveAs()
      System.IO.File.WriteAllBytes(Me.FilePath, DirectCast(Me.Streams.First(), System.IO.MemoryStream).ToArray())
    End Sub

#End Region

#End Region

  End Class
End Namespace
