Imports System.IO
Imports System.IO.Compression
Imports Rebex.IO.Compression

Namespace Io
  Friend Class ZipArchive
    Implements IDisposable

#Region " Instance "

#Region " Declarations "

    Friend Enum BackingMode
      MemoryBacked
      FileBacked
    End Enum

    Private ReadOnly Property Archive As Rebex.IO.Compression.ZipArchive = Nothing
    Private ReadOnly Property Stream As MemoryStream = Nothing
    Private ReadOnly Property Mode As BackingMode = BackingMode.MemoryBacked

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Memory-backed, unencrypted, with no forced Zip64.
    ''' </summary>
    Friend Sub New()
      MyClass.New(String.Empty, False, BackingMode.MemoryBacked, String.Empty)
    End Sub

    Friend Sub New(pPassword As String)
      MyClass.New(pPassword, False, BackingMode.MemoryBacked, String.Empty)
    End Sub

    ''' <summary>
    ''' Create an instance of this class that will create backed based on the arguments passed.
    ''' </summary>
    ''' <param name="pPassword">The password to use when encrypting the zip archive.</param>
    ''' <param name="pCreate64BitZip">Boolean flag used to control the type of zip archive to create.  If the value is True, then we create a zip archive that allows 64-bit sizes.  False means we create a zip archive that is 32 bits.</param>
    ''' <param name="pMode">The Backing mode to use while we are constructing the zip archive.  If the value is BackingMode.MemeoryBacked, then we build the archive in memory.  If the value is BackingMode.FileBacked, then we pass the location of a file (pFile) to build the zip archive in the file system.</param>
    ''' <param name="pFile">If we are creating a file backed zip archive, then this variable is used to provide the location of the file on the file system.</param>
    Friend Sub New(pPassword As String, pCreate64BitZip As Boolean, pMode As BackingMode, pFile As String)
      'Determines how to instantiate the Zip file

      Me.Mode = pMode
      ' A memory-backed archive takes no file path. A file-backed one writes to pFile.
      If Me.Mode = BackingMode.MemoryBacked Then
        If Not String.IsNullOrEmpty(pFile) Then
          Throw New Exception(String.Format("Not expecting a {0} when {1}={2}", "pFile", "Mode", Me.Mode))
        End If

        Me.Stream = New MemoryStream
        Me.Archive = New Rebex.IO.Compression.ZipArchive(Me.Stream)
      Else
        Me.Archive = New Rebex.IO.Compression.ZipArchive(pFile)
      End If

      ' This is set before any entry is added, so every entry uses it.
      Me.Archive.CompressionLevel = 9

      If pCreate64BitZip = True Then
        ' When the flag is False, the library's default Zip64 handling is kept.
        Me.Archive.Options.Zip64Mode = Rebex.IO.Compression.Zip64Mode.Always
      End If

      ' In Visual Basic, Nothing = String.Empty is True, so a null password also gives an
      ' unencrypted archive. A non-empty password encrypts entries with WinZip AES-128.
      If pPassword = String.Empty Then
        Me.Archive.Password = Nothing
      Else
        Me.Archive.Password = pPassword
        Me.Archive.EncryptionAlgorithm = Rebex.IO.Compression.EncryptionAlgorithm.WinZipAes128
      End If
    End Sub
#End Region

#Region " Methods "

    Friend Shared Sub AddLicense()
      Rebex.Licensing.Keys.Add("YOUR-REBEX-LICENSE-KEY")

    End Sub

    ''' <summary>
    ''' Memory-backed only. Archive.Save must run before the stream is copied so the bytes form a
    ''' complete archive.
    ''' </summary>
    Friend Sub Save(pFilePath As String)
      If Me.Mode = BackingMode.FileBacked Then
        Throw New Exception(String.Format("Not expecting call to {0}({1}) when {2}={3}", "Save", "pFilePath", "Mode", Me.Mode))
      End If

      Me.Archive.Save()
      System.IO.File.WriteAllBytes(pFilePath, Me.Stream.ToArray())
    End Sub

    ''' <summary>
    ''' Flush the contents of the zip archive to the backing store
    ''' used to create the archive.
    ''' </summary>
    Friend Sub Save()
      ' File-backed only. This flushes to the file given at construction.
      If Me.Mode = BackingMode.MemoryBacked Then
        Throw New Exception(String.Format("Not expecting call to {0}() when {1}={2}", "Save", "Mode", Me.Mode))
      End If

      Me.Archive.Save()
    End Sub

    Friend Function GetContent() As Byte()
      If Me.Mode = BackingMode.FileBacked Then
        Throw New Exception(String.Format("Not expecting to support {0} when {1}={2}", "GetContent", "Mode", Me.Mode))
      End If

      Me.Archive.Save()
      Return Me.Stream.ToArray()
    End Function

    Friend Sub AddEntry(pName As String, pContent As Byte())
      ' The stream is disposed on return, so it is only valid while AddFile runs.
      Using contentStream As New System.IO.MemoryStream(pContent)
        Me.AddEntry(pName, contentStream)
      End Using
    End Sub

    Friend Sub AddEntry(pName As String, pStream As System.IO.Stream)
      Me.Archive.AddFile(pStream, pName)
    End Sub

    Protected Sub Dispose() Implements IDisposable.Dispose
      Me.Archive.Close()
    End Sub

#End Region

#End Region

  End Class

End Namespace
