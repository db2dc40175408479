' Stand-in for the cloud file store's client library that the server's Dropbox upload action
' calls (the service cannot be reached here and the library is not served). Each linked account
' is a folder on this machine: <root>/<account's namespace id>/, where <root> is the folder named
' by the environment variable DROPBOX_LOCAL_ROOT (default: <temp>/dropbox). The namespace id is
' derived from the account's refresh token, so one linked account always lands in one folder.
Imports System.Security.Cryptography
Imports System.Text
Imports Dropbox.Api.Common
Imports Dropbox.Api.Files
Imports Dropbox.Api.Users

Namespace Dropbox.Api

  Public Class DropboxClient
    Implements IDisposable

    Private ReadOnly RefreshToken As String
    Private ReadOnly NamespaceId As String

    Public Sub New(pRefreshToken As String, pAppKey As String, pAppSecret As String)
      MyClass.New(pRefreshToken, Nothing)
    End Sub

    Private Sub New(pRefreshToken As String, pNamespaceId As String)
      If String.IsNullOrEmpty(pRefreshToken) Then Throw New ArgumentException("A refresh token is required.", NameOf(pRefreshToken))
      RefreshToken = pRefreshToken
      NamespaceId = If(pNamespaceId, GetNamespaceId(pRefreshToken))
      Users = New UsersUserRoutes(Me)
      Files = New FilesUserRoutes(Me)
    End Sub

    Public ReadOnly Property Users As UsersUserRoutes
    Public ReadOnly Property Files As FilesUserRoutes

    Friend ReadOnly Property AccountNamespaceId As String
      Get
        Return GetNamespaceId(RefreshToken)
      End Get
    End Property

    ''' <summary>The local folder that stands for the namespace that paths are resolved in.</summary>
    Friend ReadOnly Property RootDirectoryPath As String
      Get
        Dim lRoot As String = Environment.GetEnvironmentVariable("DROPBOX_LOCAL_ROOT")
        If String.IsNullOrEmpty(lRoot) Then lRoot = Path.Combine(Path.GetTempPath(), "dropbox")
        Return Path.Combine(lRoot, NamespaceId)
      End Get
    End Property

    ''' <summary>A client whose paths are resolved in the given namespace.</summary>
    Public Function WithPathRoot(pPathRoot As PathRoot) As DropboxClient
      Return New DropboxClient(RefreshToken, pPathRoot.NamespaceId)
    End Function

    Private Shared Function GetNamespaceId(pRefreshToken As String) As String
      Using lSha As SHA256 = SHA256.Create()
        Dim lHash As Byte() = lSha.ComputeHash(Encoding.UTF8.GetBytes(pRefreshToken))
        Return BitConverter.ToUInt32(lHash, 0).ToString()
      End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

  End Class

End Namespace

Namespace Dropbox.Api.Common

  Public Class PathRoot

    Protected Sub New(pNamespaceId As String)
      NamespaceId = pNamespaceId
    End Sub

    Friend ReadOnly Property NamespaceId As String

    ''' <summary>Paths are resolved in the given root namespace.</summary>
    Public Class Root
      Inherits PathRoot

      Public Sub New(pNamespaceId As String)
        MyBase.New(pNamespaceId)
      End Sub
    End Class

  End Class

End Namespace

Namespace Dropbox.Api.Users

  Public Class RootInfo
    Public Property RootNamespaceId As String
  End Class

  Public Class FullAccount
    Public Property RootInfo As RootInfo
  End Class

  Public Class UsersUserRoutes

    Private ReadOnly Client As DropboxClient

    Friend Sub New(pClient As DropboxClient)
      Client = pClient
    End Sub

    Public Function GetCurrentAccountAsync() As Task(Of FullAccount)
      Return Task.Run(Function() New FullAccount With {.RootInfo = New RootInfo With {.RootNamespaceId = Client.AccountNamespaceId}})
    End Function

  End Class

End Namespace

Namespace Dropbox.Api.Files

  Public Class WriteMode

    Protected Sub New()
    End Sub

    ''' <summary>An existing file at the path is replaced.</summary>
    Public NotInheritable Class Overwrite
      Inherits WriteMode

      Private Sub New()
      End Sub

      Public Shared ReadOnly Property Instance As New Overwrite
    End Class

  End Class

  Public Class FileMetadata
    Public Property Name As String
    Public Property PathDisplay As String
    Public Property Size As ULong
  End Class

  Public Class FilesUserRoutes

    Private ReadOnly Client As DropboxClient

    Friend Sub New(pClient As DropboxClient)
      Client = pClient
    End Sub

    ''' <summary>
    ''' Writes the body to the path ("/dir/name"), creating missing folders; the only write mode,
    ''' Overwrite, replaces an existing file. The other arguments have no effect here.
    ''' </summary>
    Public Function UploadAsync(pPath As String, pMode As WriteMode, pAutorename As Boolean, pClientModified As DateTime?, pMute As Boolean, pPropertyGroups As IEnumerable(Of Object), pStrictConflict As Boolean, pContentHash As String, pBody As Stream) As Task(Of FileMetadata)
      Return Task.Run(Function()
                        If pPath Is Nothing OrElse Not pPath.StartsWith("/") OrElse pPath.EndsWith("/") Then Throw New ArgumentException("The path '" & pPath & "' is not a valid file path.")
                        Dim lLocalPath As String = Path.Combine(Client.RootDirectoryPath, pPath.Substring(1).Replace("/"c, Path.DirectorySeparatorChar))
                        Directory.CreateDirectory(Path.GetDirectoryName(lLocalPath))
                        Using lFile As New FileStream(lLocalPath, FileMode.Create, FileAccess.Write)
                          pBody.CopyTo(lFile)
                        End Using
                        Return New FileMetadata With {.Name = Path.GetFileName(lLocalPath), .PathDisplay = pPath, .Size = CULng(New FileInfo(lLocalPath).Length)}
                      End Function)
    End Function

  End Class

End Namespace
