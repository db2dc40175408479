' Stand-in for the zip archive of the paid compression library that the server calls (the library
' is not to be used here). Entries are written with SharpZipLib as they are added; WinZip AES-128
' encryption is used when a password is set, Zip64 headers when Zip64Mode is Always. Save writes
' the central directory; the archive takes no entries after that.
Imports ICSharpCode.SharpZipLib.Zip

Namespace Rebex.IO.Compression

  Public Enum Zip64Mode
    Auto
    Always
  End Enum

  Public Enum EncryptionAlgorithm
    None
    WinZipAes128
  End Enum

  Public Class ZipArchiveOptions
    Public Property Zip64Mode As Zip64Mode = Zip64Mode.Auto
  End Class

  Public Class ZipArchive
    Implements IDisposable

    Private ReadOnly Target As Stream
    Private ReadOnly OwnsTarget As Boolean
    Private Output As ZipOutputStream = Nothing
    Private IsSaved As Boolean = False

    ''' <summary>An archive written into the given stream.</summary>
    Public Sub New(pStream As Stream)
      Target = pStream
      OwnsTarget = False
    End Sub

    ''' <summary>An archive written to the file at the given path (created or replaced).</summary>
    Public Sub New(pFilePath As String)
      Target = New FileStream(pFilePath, FileMode.Create, FileAccess.ReadWrite)
      OwnsTarget = True
    End Sub

    ''' <summary>Deflate level, 0 (store) to 9 (best).</summary>
    Public Property CompressionLevel As Integer = 6
    Public ReadOnly Property Options As New ZipArchiveOptions
    Public Property Password As String = Nothing
    Public Property EncryptionAlgorithm As EncryptionAlgorithm = EncryptionAlgorithm.None

    Private Function GetOutput() As ZipOutputStream
      If IsSaved Then Throw New InvalidOperationException("The archive has already been saved.")
      If Output Is Nothing Then
        Output = New ZipOutputStream(Target) With {.IsStreamOwner = False}
        Output.SetLevel(CompressionLevel)
        Output.UseZip64 = If(Options.Zip64Mode = Zip64Mode.Always, UseZip64.On, UseZip64.Dynamic)
        If Not String.IsNullOrEmpty(Password) Then Output.Password = Password
      End If
      Return Output
    End Function

    ''' <summary>Adds the rest of the stream as an entry of the given name (path with "/").</summary>
    Public Sub AddFile(pStream As Stream, pName As String)
      Dim lOutput As ZipOutputStream = GetOutput()
      Dim lEntry As New ZipEntry(ZipEntry.CleanName(pName)) With {.DateTime = DateTime.Now}
      If Not String.IsNullOrEmpty(Password) AndAlso EncryptionAlgorithm = EncryptionAlgorithm.WinZipAes128 Then lEntry.AESKeySize = 128
      lOutput.PutNextEntry(lEntry)
      pStream.CopyTo(lOutput)
      lOutput.CloseEntry()
    End Sub

    ''' <summary>Completes the archive in its stream or file.</summary>
    Public Sub Save()
      If IsSaved Then Return
      GetOutput().Finish()
      Target.Flush()
      IsSaved = True
    End Sub

    Public Sub Close()
      Save()
      Output.Dispose()
      If OwnsTarget Then Target.Dispose()
    End Sub

    Private Sub Dispose() Implements IDisposable.Dispose
      Close()
    End Sub

  End Class

End Namespace
