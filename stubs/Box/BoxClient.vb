' Stand-in for the cloud content store's client library that the server's Box upload action calls
' (the service cannot be reached here and the library is not served). An enterprise is a folder
' on this machine: <root>/<enterprise id>/, where <root> is the folder named by the environment
' variable BOX_LOCAL_ROOT (default: <temp>/box). Folder "0" is that folder; every other item's id
' is its path below it ("reports/daily"). The admin token is issued here for the app's
' configuration; no key is checked.
Imports Box.V2.Config
Imports Box.V2.Managers
Imports Box.V2.Models
Imports Newtonsoft.Json.Linq

Namespace Box.V2.Config

  Public Class BoxConfig
    Public Property ClientId As String
    Public Property EnterpriseId As String
  End Class

  Public Class BoxConfigBuilder

    Private ReadOnly Config As BoxConfig

    Private Sub New(pConfig As BoxConfig)
      Config = pConfig
    End Sub

    ''' <summary>Reads an app's settings file: boxAppSettings.clientID and enterpriseID.</summary>
    Public Shared Function CreateFromJsonString(pJson As String) As BoxConfigBuilder
      Dim lJson As JObject = JObject.Parse(pJson)
      Return New BoxConfigBuilder(New BoxConfig With {.ClientId = CStr(lJson.SelectToken("boxAppSettings.clientID")), .EnterpriseId = CStr(lJson("enterpriseID"))})
    End Function

    Public Function Build() As BoxConfig
      Return Config
    End Function

  End Class

End Namespace

Namespace Box.V2.JWTAuth

  Public Class BoxJWTAuth

    Private ReadOnly Config As BoxConfig

    Public Sub New(pConfig As BoxConfig)
      Config = pConfig
    End Sub

    Public Function AdminTokenAsync() As Task(Of String)
      Return Task.Run(Function()
                        If String.IsNullOrEmpty(Config.ClientId) OrElse String.IsNullOrEmpty(Config.EnterpriseId) Then Throw New UnauthorizedAccessException("The app's client id and enterprise id are required.")
                        Return Guid.NewGuid().ToString("N")
                      End Function)
    End Function

    ''' <summary>A client acting as the enterprise's service account.</summary>
    Public Function AdminClient(pAdminToken As String) As BoxClient
      If String.IsNullOrEmpty(pAdminToken) Then Throw New UnauthorizedAccessException("An admin token is required.")
      Dim lRoot As String = Environment.GetEnvironmentVariable("BOX_LOCAL_ROOT")
      If String.IsNullOrEmpty(lRoot) Then lRoot = Path.Combine(Path.GetTempPath(), "box")
      Return New BoxClient(Path.Combine(lRoot, Config.EnterpriseId))
    End Function

  End Class

End Namespace

Namespace Box.V2

  Public Class BoxClient

    Friend Sub New(pRootDirectoryPath As String)
      Directory.CreateDirectory(pRootDirectoryPath)
      FoldersManager = New BoxFoldersManager(pRootDirectoryPath)
      FilesManager = New BoxFilesManager(pRootDirectoryPath)
    End Sub

    Public ReadOnly Property FoldersManager As BoxFoldersManager
    Public ReadOnly Property FilesManager As BoxFilesManager

  End Class

End Namespace

Namespace Box.V2.Models

  Public Class BoxRequestEntity
    Public Property Id As String
  End Class

  Public Class BoxFolderRequest
    Public Property Name As String
    Public Property Parent As BoxRequestEntity
  End Class

  Public Class BoxFileRequest
    Public Property Name As String
    Public Property Parent As BoxRequestEntity
  End Class

  Public Class BoxItem
    Public Property Id As String
    Public Property Name As String
  End Class

  Public Class BoxFolder
    Inherits BoxItem
  End Class

  Public Class BoxFile
    Inherits BoxItem
  End Class

  Public Class BoxCollection(Of T)
    Public Property Entries As List(Of T)
  End Class

End Namespace

Namespace Box.V2.Managers

  ''' <summary>Maps item ids to paths below the enterprise's folder.</summary>
  Public MustInherit Class BoxResourceManager

    Protected ReadOnly RootDirectoryPath As String

    Protected Sub New(pRootDirectoryPath As String)
      RootDirectoryPath = pRootDirectoryPath
    End Sub

    Protected Function GetLocalPath(pId As String) As String
      If String.IsNullOrEmpty(pId) OrElse pId = "0" Then Return RootDirectoryPath
      Return Path.Combine(RootDirectoryPath, pId.Replace("/"c, Path.DirectorySeparatorChar))
    End Function

    Protected Shared Function GetChildId(pParentId As String, pName As String) As String
      Return If(String.IsNullOrEmpty(pParentId) OrElse pParentId = "0", pName, pParentId & "/" & pName)
    End Function

  End Class

  Public Class BoxFoldersManager
    Inherits BoxResourceManager

    Friend Sub New(pRootDirectoryPath As String)
      MyBase.New(pRootDirectoryPath)
    End Sub

    ''' <summary>The folder's subfolders, then its files, each by name; a page of pLimit from pOffset.</summary>
    Public Function GetFolderItemsAsync(pId As String, pLimit As Integer, pOffset As Integer, pFields As IEnumerable(Of String)) As Task(Of BoxCollection(Of BoxItem))
      Return Task.Run(Function()
                        Dim lDirectory As New DirectoryInfo(GetLocalPath(pId))
                        If Not lDirectory.Exists Then Throw New DirectoryNotFoundException("Folder '" & pId & "' not found.")
                        Dim lItems As New List(Of BoxItem)
                        lItems.AddRange(lDirectory.GetDirectories().OrderBy(Function(d) d.Name).Select(Function(d) New BoxFolder With {.Id = GetChildId(pId, d.Name), .Name = d.Name}))
                        lItems.AddRange(lDirectory.GetFiles().OrderBy(Function(f) f.Name).Select(Function(f) New BoxFile With {.Id = GetChildId(pId, f.Name), .Name = f.Name}))
                        Return New BoxCollection(Of BoxItem) With {.Entries = lItems.Skip(pOffset).Take(pLimit).ToList()}
                      End Function)
    End Function

    ''' <summary>Creates the folder in its parent; a name already taken there is a conflict.</summary>
    Public Function CreateAsync(pFolderRequest As BoxFolderRequest) As Task(Of BoxFolder)
      Return Task.Run(Function()
                        Dim lId As String = GetChildId(pFolderRequest.Parent.Id, pFolderRequest.Name)
                        Dim lPath As String = GetLocalPath(lId)
                        If Not Directory.Exists(GetLocalPath(pFolderRequest.Parent.Id)) Then Throw New DirectoryNotFoundException("Folder '" & pFolderRequest.Parent.Id & "' not found.")
                        If Directory.Exists(lPath) OrElse File.Exists(lPath) Then Throw New IOException("Conflict: '" & pFolderRequest.Name & "' already exists.")
                        Directory.CreateDirectory(lPath)
                        Return New BoxFolder With {.Id = lId, .Name = pFolderRequest.Name}
                      End Function)
    End Function

  End Class

  Public Class BoxFilesManager
    Inherits BoxResourceManager

    Friend Sub New(pRootDirectoryPath As String)
      MyBase.New(pRootDirectoryPath)
    End Sub

    ''' <summary>Uploads a new file into its parent folder; a name already taken there is a conflict.</summary>
    Public Function UploadAsync(pFileRequest As BoxFileRequest, pStream As Stream) As Task(Of BoxFile)
      Return Task.Run(Function()
                        Dim lId As String = GetChildId(pFileRequest.Parent.Id, pFileRequest.Name)
                        Dim lPath As String = GetLocalPath(lId)
                        If Not Directory.Exists(GetLocalPath(pFileRequest.Parent.Id)) Then Throw New DirectoryNotFoundException("Folder '" & pFileRequest.Parent.Id & "' not found.")
                        If Directory.Exists(lPath) OrElse File.Exists(lPath) Then Throw New IOException("Conflict: '" & pFileRequest.Name & "' already exists.")
                        Using lFile As New FileStream(lPath, FileMode.CreateNew, FileAccess.Write)
                          pStream.CopyTo(lFile)
                        End Using
                        Return New BoxFile With {.Id = lId, .Name = pFileRequest.Name}
                      End Function)
    End Function

    Public Function DeleteAsync(pId As String) As Task(Of Boolean)
      Return Task.Run(Function()
                        Dim lPath As String = GetLocalPath(pId)
                        If Not File.Exists(lPath) Then Throw New FileNotFoundException("File '" & pId & "' not found.")
                        File.Delete(lPath)
                        Return True
                      End Function)
    End Function

  End Class

End Namespace
