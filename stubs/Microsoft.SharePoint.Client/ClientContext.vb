' Stand-in for the SharePoint client object model that the server's SharePoint upload action and
' high-trust add-in helper call (not served, and the service cannot be had here). A site is a
' folder on this machine: <root>/<host>/<site path>, where <root> is the folder named by the
' environment variable SHAREPOINT_LOCAL_ROOT (default: <temp>/sharepoint); a document library is
' a folder in its site's folder, named by its title. As in the real model, Load and Add only queue
' work, and ExecuteQuery carries it out: it raises ExecutingWebRequest, makes the folders and
' writes the files that were added, then reads what was loaded, failing where a folder is missing.
' Credentials and bearer tokens are passed on but not checked.
Imports System.Net

Namespace Microsoft.SharePoint.Client

  Public Enum ClientAuthenticationMode
    [Default]
    FormsAuthentication
    Anonymous
  End Enum

  Public Class ClientContext
    Implements IDisposable

    Private ReadOnly PendingActions As New List(Of Action)
    Private ReadOnly PendingLoads As New List(Of ClientObject)

    Public Sub New(pSiteUrl As String)
      Dim lUri As New Uri(pSiteUrl, UriKind.Absolute)
      Url = pSiteUrl
      HostFolder = Path.Combine(If(Environment.GetEnvironmentVariable("SHAREPOINT_LOCAL_ROOT"), Path.Combine(Path.GetTempPath(), "sharepoint")), lUri.Authority.Replace(":", "_"))
      Web = New Web(Me, Uri.UnescapeDataString(lUri.AbsolutePath).TrimEnd("/"c))
    End Sub

    Public ReadOnly Property Url As String
    Public ReadOnly Property Web As Web
    Public Property AuthenticationMode As ClientAuthenticationMode = ClientAuthenticationMode.Default
    Public Property Credentials As ICredentials
    Public Event ExecutingWebRequest As EventHandler(Of WebRequestEventArgs)

    Friend ReadOnly Property HostFolder As String

    Friend Function GetLocalPath(pServerRelativeUrl As String) As String
      Return Path.Combine({HostFolder}.Concat(pServerRelativeUrl.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)).ToArray())
    End Function

    Friend Sub Enqueue(pAction As Action)
      PendingActions.Add(pAction)
    End Sub

    Public Sub Load(Of T As ClientObject)(pClientObject As T)
      PendingLoads.Add(pClientObject)
    End Sub

    Public Sub ExecuteQuery()
      Dim lActions As List(Of Action) = PendingActions.ToList()
      Dim lLoads As List(Of ClientObject) = PendingLoads.ToList()
      PendingActions.Clear()
      PendingLoads.Clear()

      RaiseEvent ExecutingWebRequest(Me, New WebRequestEventArgs(New WebRequestExecutor(Url.TrimEnd("/"c) & "/_vti_bin/client.svc/ProcessQuery")))
      ' The site itself always exists.
      Directory.CreateDirectory(GetLocalPath(Web.ServerRelativeUrl))
      For Each lAction In lActions
        lAction()
      Next
      For Each lObject In lLoads
        lObject.Retrieve()
      Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      PendingActions.Clear()
      PendingLoads.Clear()
    End Sub

  End Class

  Public Class WebRequestEventArgs
    Inherits EventArgs

    Friend Sub New(pExecutor As WebRequestExecutor)
      WebRequestExecutor = pExecutor
    End Sub

    Public ReadOnly Property WebRequestExecutor As WebRequestExecutor

  End Class

  ''' <summary>The request is made but never sent.</summary>
  Public Class WebRequestExecutor

    Friend Sub New(pUrl As String)
      WebRequest = CType(Net.WebRequest.Create(pUrl), HttpWebRequest)
    End Sub

    Public ReadOnly Property WebRequest As HttpWebRequest
    Public ReadOnly Property RequestHeaders As New WebHeaderCollection()

  End Class

  Public MustInherit Class ClientObject

    Friend Sub New(pContext As ClientContext)
      Context = pContext
    End Sub

    Public ReadOnly Property Context As ClientContext

    Friend MustOverride Sub Retrieve()

  End Class

  Public Class Web
    Inherits ClientObject

    Friend Sub New(pContext As ClientContext, pServerRelativeUrl As String)
      MyBase.New(pContext)
      ServerRelativeUrl = If(pServerRelativeUrl = String.Empty, "/", pServerRelativeUrl)
      Lists = New ListCollection(Me)
    End Sub

    Public ReadOnly Property ServerRelativeUrl As String
    Public ReadOnly Property Lists As ListCollection

    Public ReadOnly Property RootFolder As Folder
      Get
        Return New Folder(Context, ServerRelativeUrl)
      End Get
    End Property

    Public Function GetFolderByServerRelativeUrl(pServerRelativeUrl As String) As Folder
      Return New Folder(Context, pServerRelativeUrl.TrimEnd("/"c))
    End Function

    Friend Overrides Sub Retrieve()
    End Sub

  End Class

  Public Class ListCollection

    Private ReadOnly Web As Web

    Friend Sub New(pWeb As Web)
      Web = pWeb
    End Sub

    Public Function GetByTitle(pTitle As String) As List
      Return New List(Web.Context, Web.ServerRelativeUrl.TrimEnd("/"c) & "/" & pTitle)
    End Function

  End Class

  Public Class List
    Inherits ClientObject

    Private ReadOnly ServerRelativeUrl As String

    Friend Sub New(pContext As ClientContext, pServerRelativeUrl As String)
      MyBase.New(pContext)
      ServerRelativeUrl = pServerRelativeUrl
    End Sub

    Public ReadOnly Property RootFolder As Folder
      Get
        Return New Folder(Context, ServerRelativeUrl)
      End Get
    End Property

    Friend Overrides Sub Retrieve()
      RootFolder.Retrieve()
    End Sub

  End Class

  Public Class Folder
    Inherits ClientObject

    Friend Sub New(pContext As ClientContext, pServerRelativeUrl As String)
      MyBase.New(pContext)
      ServerRelativeUrl = If(pServerRelativeUrl = String.Empty, "/", pServerRelativeUrl)
      Files = New FileCollection(Me)
      Folders = New FolderCollection(Me)
    End Sub

    Public ReadOnly Property ServerRelativeUrl As String
    Public ReadOnly Property Files As FileCollection
    Public ReadOnly Property Folders As FolderCollection

    Public ReadOnly Property Name As String
      Get
        Return ServerRelativeUrl.Substring(ServerRelativeUrl.LastIndexOf("/"c) + 1)
      End Get
    End Property

    Friend ReadOnly Property LocalPath As String
      Get
        Return Context.GetLocalPath(ServerRelativeUrl)
      End Get
    End Property

    Friend Overrides Sub Retrieve()
      If Not Directory.Exists(LocalPath) Then
        Throw New DirectoryNotFoundException($"File Not Found: the folder '{ServerRelativeUrl}' does not exist on the site '{Context.Url}'.")
      End If
    End Sub

  End Class

  Public Class FolderCollection
    Inherits ClientObject
    Implements IEnumerable(Of Folder)

    Private ReadOnly Parent As Folder
    Friend Items As List(Of Folder) = Nothing

    Friend Sub New(pParent As Folder)
      MyBase.New(pParent.Context)
      Parent = pParent
    End Sub

    Public Function Add(pName As String) As Folder
      Dim lFolder As New Folder(Context, Parent.ServerRelativeUrl.TrimEnd("/"c) & "/" & pName)
      Context.Enqueue(Sub()
                        Parent.Retrieve()
                        Directory.CreateDirectory(lFolder.LocalPath)
                        ' A folder made here holds no folders yet.
                        lFolder.Folders.Items = New List(Of Folder)
                      End Sub)
      Items?.Add(lFolder)
      Return lFolder
    End Function

    Friend Overrides Sub Retrieve()
      Parent.Retrieve()
      Items = Directory.GetDirectories(Parent.LocalPath).OrderBy(Function(pPath) pPath).Select(Function(pPath) New Folder(Context, Parent.ServerRelativeUrl.TrimEnd("/"c) & "/" & Path.GetFileName(pPath))).ToList()
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Folder) Implements IEnumerable(Of Folder).GetEnumerator
      If Items Is Nothing Then Throw New InvalidOperationException("The collection has not been initialized: load it and call ExecuteQuery first.")
      Return Items.ToList().GetEnumerator()
    End Function

    Private Function GetUntypedEnumerator() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function

  End Class

  Public Class FileCollection
    Inherits ClientObject

    Private ReadOnly Parent As Folder

    Friend Sub New(pParent As Folder)
      MyBase.New(pParent.Context)
      Parent = pParent
    End Sub

    Public Function Add(pInformation As FileCreationInformation) As File
      Dim lFile As New File(Parent.ServerRelativeUrl.TrimEnd("/"c) & "/" & pInformation.Url)
      Dim lPath As String = Path.Combine(Parent.LocalPath, pInformation.Url)
      Context.Enqueue(Sub()
                        Parent.Retrieve()
                        If IO.File.Exists(lPath) AndAlso Not pInformation.Overwrite Then
                          Throw New IOException($"A file with the name '{lFile.ServerRelativeUrl}' already exists.")
                        End If
                        Using lTarget As FileStream = IO.File.Create(lPath)
                          pInformation.ContentStream.CopyTo(lTarget)
                        End Using
                      End Sub)
      Return lFile
    End Function

    Friend Overrides Sub Retrieve()
      Parent.Retrieve()
    End Sub

  End Class

  Public Class File

    Friend Sub New(pServerRelativeUrl As String)
      ServerRelativeUrl = pServerRelativeUrl
    End Sub

    Public ReadOnly Property ServerRelativeUrl As String

  End Class

  Public Class FileCreationInformation
    Public Property ContentStream As Stream
    Public Property Url As String
    Public Property Overwrite As Boolean
  End Class

End Namespace
