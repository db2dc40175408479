' Stand-in for the managed file-transfer service's client library that the server's Files.com
' upload action calls (the service cannot be reached here and the library is not served). The
' site is a folder on this machine, named by the environment variable FILESCOM_LOCAL_ROOT
' (default: <temp>/filescom); an API key is required and not checked further. The last client
' created serves the model classes' calls.
Namespace FilesCom

  Public Class FilesConfiguration
    Public Property ApiKey As String
  End Class

  Public Class FilesClient

    Friend Shared Property Current As FilesClient = Nothing

    Public Sub New(pConfiguration As FilesConfiguration)
      Configuration = pConfiguration
      Current = Me
    End Sub

    Public ReadOnly Property Configuration As FilesConfiguration

    ''' <summary>The local folder that stands for the site.</summary>
    Friend Function GetSiteDirectoryPath() As String
      If String.IsNullOrEmpty(Configuration.ApiKey) Then Throw New UnauthorizedAccessException("An API key is required.")
      Dim lRoot As String = Environment.GetEnvironmentVariable("FILESCOM_LOCAL_ROOT")
      If String.IsNullOrEmpty(lRoot) Then lRoot = Path.Combine(Path.GetTempPath(), "filescom")
      Return lRoot
    End Function

  End Class

End Namespace

Namespace FilesCom.Models

  Public Class RemoteFile

    ''' <summary>
    ''' Writes the stream to the path, replacing a file there. Missing parent
    ''' folders are created when pParams("mkdir_parents") is True, else they fail the upload.
    ''' </summary>
    Public Shared Function UploadFile(pDestinationPath As String, pSource As Stream, pLength As Long, pModifiedTime As DateTime, pOptions As Object, pParams As Dictionary(Of String, Object)) As Task(Of Boolean)
      Dim lClient As FilesClient = FilesClient.Current
      Return Task.Run(Function()
                        If lClient Is Nothing Then Throw New InvalidOperationException("No client has been configured.")
                        Dim lLocalPath As String = Path.Combine(lClient.GetSiteDirectoryPath(), pDestinationPath.TrimStart("/"c).Replace("/"c, Path.DirectorySeparatorChar))
                        Dim lDirectoryPath As String = Path.GetDirectoryName(lLocalPath)
                        If Not Directory.Exists(lDirectoryPath) Then
                          If pParams IsNot Nothing AndAlso pParams.ContainsKey("mkdir_parents") AndAlso CBool(pParams("mkdir_parents")) Then
                            Directory.CreateDirectory(lDirectoryPath)
                          Else
                            Return False
                          End If
                        End If
                        Using lFile As New FileStream(lLocalPath, FileMode.Create, FileAccess.Write)
                          pSource.CopyTo(lFile)
                        End Using
                        File.SetLastWriteTime(lLocalPath, pModifiedTime)
                        Return True
                      End Function)
    End Function

  End Class

End Namespace
