Namespace Microsoft.Graph

  Public Class Site
    Public Property Id As String
    Public Property Name As String
  End Class

  Public Class Drive
    Public Property Id As String
    Public Property Name As String
  End Class

  Public Class DriveItem
    Public Property Id As String
    Public Property Name As String
    Public Property Size As Long?
  End Class

  Public Interface IGraphServiceSitesCollectionPage
    ReadOnly Property CurrentPage As IList(Of Site)
    ReadOnly Property NextPageRequest As GraphServiceSitesCollectionRequest
  End Interface

  Friend Class GraphServiceSitesCollectionPage
    Implements IGraphServiceSitesCollectionPage
    Friend Sub New(pSites As IList(Of Site))
      CurrentPage = pSites
    End Sub
    Public ReadOnly Property CurrentPage As IList(Of Site) Implements IGraphServiceSitesCollectionPage.CurrentPage
    Public ReadOnly Property NextPageRequest As GraphServiceSitesCollectionRequest Implements IGraphServiceSitesCollectionPage.NextPageRequest
  End Class

  Public Class GraphServiceSitesCollectionRequestBuilder
    Private ReadOnly _Client As GraphServiceClient
    Friend Sub New(pClient As GraphServiceClient)
      _Client = pClient
    End Sub

    Default Public ReadOnly Property Item(id As String) As ISiteRequestBuilder
      Get
        Return New SiteRequestBuilder(_Client, id)
      End Get
    End Property

    Public Function Request() As GraphServiceSitesCollectionRequest
      Return New GraphServiceSitesCollectionRequest(_Client)
    End Function
  End Class

  ''' <summary>Lists the site folders whose name contains the "search" option ("*" lists all).</summary>
  Public Class GraphServiceSitesCollectionRequest
    Private ReadOnly _Client As GraphServiceClient
    Friend Sub New(pClient As GraphServiceClient)
      _Client = pClient
    End Sub

    Public ReadOnly Property QueryOptions As New List(Of QueryOption)

    Public Function [Select](value As String) As GraphServiceSitesCollectionRequest
      Return Me
    End Function

    Public Function GetAsync() As Task(Of IGraphServiceSitesCollectionPage)
      LocalTenant.Authenticate(_Client)
      Dim lSearch = QueryOptions.Where(Function(q) q.Name = "search").Select(Function(q) q.Value).FirstOrDefault()
      If String.IsNullOrEmpty(lSearch) Then lSearch = "*"
      Dim lSites As New List(Of Site)
      If Directory.Exists(LocalTenant.SitesPath) Then
        For Each lFolder In Directory.GetDirectories(LocalTenant.SitesPath).OrderBy(Function(f) f)
          Dim lId = Path.GetFileName(lFolder)
          Dim lName = lId.Split(","c).Last()
          If lSearch = "*" OrElse lName.IndexOf(lSearch, StringComparison.OrdinalIgnoreCase) >= 0 Then
            lSites.Add(New Site With {.Id = lId, .Name = lName})
          End If
        Next
      End If
      Return Task.FromResult(Of IGraphServiceSitesCollectionPage)(New GraphServiceSitesCollectionPage(lSites))
    End Function
  End Class

  Public Interface ISiteRequestBuilder
    ReadOnly Property Drive As IDriveRequestBuilder
    ReadOnly Property Drives As ISiteDrivesCollectionRequestBuilder
  End Interface

  Public Interface IDriveRequestBuilder
    ReadOnly Property Root As IDriveItemRequestBuilder
  End Interface

  Public Interface IDriveItemRequestBuilder
    Function ItemWithPath(path As String) As IDriveItemRequestBuilder
    Function CreateUploadSession(Optional item As Object = Nothing) As IDriveItemCreateUploadSessionRequestBuilder
  End Interface

  Public Interface IDriveItemCreateUploadSessionRequestBuilder
    Function Request() As IDriveItemCreateUploadSessionRequest
  End Interface

  Public Interface IDriveItemCreateUploadSessionRequest
    Function PostAsync() As Task(Of UploadSession)
  End Interface

  Public Interface ISiteDrivesCollectionRequestBuilder
    Default ReadOnly Property Item(id As String) As IDriveRequestBuilder
    Function Request() As ISiteDrivesCollectionRequest
  End Interface

  Public Interface ISiteDrivesCollectionRequest
    Function GetAsync() As Task(Of IList(Of Drive))
  End Interface

  Friend Class SiteRequestBuilder
    Implements ISiteRequestBuilder, ISiteDrivesCollectionRequestBuilder, ISiteDrivesCollectionRequest

    Private ReadOnly _Client As GraphServiceClient
    Private ReadOnly _SitePath As String

    Friend Sub New(pClient As GraphServiceClient, pSiteId As String)
      _Client = pClient
      _SitePath = Path.Combine(LocalTenant.SitesPath, LocalTenant.SafeName(pSiteId))
    End Sub

    Public ReadOnly Property Drive As IDriveRequestBuilder Implements ISiteRequestBuilder.Drive
      Get
        Return New DriveItemRequestBuilder(_Client, Path.Combine(_SitePath, "Documents"), String.Empty)
      End Get
    End Property

    Public ReadOnly Property Drives As ISiteDrivesCollectionRequestBuilder Implements ISiteRequestBuilder.Drives
      Get
        Return Me
      End Get
    End Property

    Default Public ReadOnly Property Item(id As String) As IDriveRequestBuilder Implements ISiteDrivesCollectionRequestBuilder.Item
      Get
        Return New DriveItemRequestBuilder(_Client, Path.Combine(_SitePath, LocalTenant.SafeName(id)), String.Empty)
      End Get
    End Property

    Public Function Request() As ISiteDrivesCollectionRequest Implements ISiteDrivesCollectionRequestBuilder.Request
      Return Me
    End Function

    Public Function GetAsync() As Task(Of IList(Of Drive)) Implements ISiteDrivesCollectionRequest.GetAsync
      LocalTenant.Authenticate(_Client)
      If Not Directory.Exists(_SitePath) Then Throw New ServiceException("The site '" & Path.GetFileName(_SitePath) & "' does not exist.")
      Dim lDrives As IList(Of Drive) = Directory.GetDirectories(_SitePath).Select(Function(f) New Drive With {.Id = Path.GetFileName(f), .Name = Path.GetFileName(f)}).ToList()
      Return Task.FromResult(lDrives)
    End Function
  End Class

  Friend Class DriveItemRequestBuilder
    Implements IDriveRequestBuilder, IDriveItemRequestBuilder, IDriveItemCreateUploadSessionRequestBuilder, IDriveItemCreateUploadSessionRequest

    Private ReadOnly _Client As GraphServiceClient
    Private ReadOnly _DrivePath As String
    Private ReadOnly _ItemPath As String

    Friend Sub New(pClient As GraphServiceClient, pDrivePath As String, pItemPath As String)
      _Client = pClient
      _DrivePath = pDrivePath
      _ItemPath = pItemPath
    End Sub

    Public ReadOnly Property Root As IDriveItemRequestBuilder Implements IDriveRequestBuilder.Root
      Get
        Return New DriveItemRequestBuilder(_Client, _DrivePath, String.Empty)
      End Get
    End Property

    Public Function ItemWithPath(itemPath As String) As IDriveItemRequestBuilder Implements IDriveItemRequestBuilder.ItemWithPath
      Return New DriveItemRequestBuilder(_Client, _DrivePath, (If(itemPath, String.Empty)).Trim("/"c, "\"c))
    End Function

    Public Function CreateUploadSession(Optional item As Object = Nothing) As IDriveItemCreateUploadSessionRequestBuilder Implements IDriveItemRequestBuilder.CreateUploadSession
      Return Me
    End Function

    Public Function Request() As IDriveItemCreateUploadSessionRequest Implements IDriveItemCreateUploadSessionRequestBuilder.Request
      Return Me
    End Function

    Public Function PostAsync() As Task(Of UploadSession) Implements IDriveItemCreateUploadSessionRequest.PostAsync
      LocalTenant.Authenticate(_Client)
      Dim lSiteFolder = Path.GetDirectoryName(_DrivePath)
      If Not Directory.Exists(lSiteFolder) Then Throw New ServiceException("The site '" & Path.GetFileName(lSiteFolder) & "' does not exist.")
      Dim lTarget = Path.Combine(_DrivePath, _ItemPath.Replace("\"c, "/"c).Replace("/"c, Path.DirectorySeparatorChar))
      Return Task.FromResult(New UploadSession With {.UploadUrl = lTarget, .ExpirationDateTime = DateTimeOffset.UtcNow.AddHours(1)})
    End Function
  End Class

  Public Class UploadSession
    Public Property UploadUrl As String
    Public Property ExpirationDateTime As DateTimeOffset?
  End Class

  Public Class UploadResult(Of T)
    Public Property UploadSucceeded As Boolean
    Public Property ItemResponse As T
    Public Property Location As Uri
  End Class

  ''' <summary>Writes the stream to the session's target file in slices of the given size.</summary>
  Public Class LargeFileUploadTask(Of T As New)
    Private ReadOnly _Session As UploadSession
    Private ReadOnly _Stream As Stream
    Private ReadOnly _SliceSize As Integer

    Public Sub New(uploadSession As UploadSession, uploadStream As Stream, Optional maxSliceSize As Integer = 5 * 1024 * 1024, Optional baseClient As Object = Nothing)
      _Session = uploadSession
      _Stream = uploadStream
      _SliceSize = Math.Max(1, maxSliceSize)
    End Sub

    Public Function UploadAsync(Optional progress As IProgress(Of Long) = Nothing, Optional maxTries As Integer = 3) As Task(Of UploadResult(Of T))
      Dim lTarget = _Session.UploadUrl
      Directory.CreateDirectory(Path.GetDirectoryName(lTarget))
      Dim lBuffer(_SliceSize - 1) As Byte
      Dim lTotal As Long = 0
      Using lFile As New FileStream(lTarget, FileMode.Create, FileAccess.Write)
        Do
          Dim lRead = _Stream.Read(lBuffer, 0, lBuffer.Length)
          If lRead <= 0 Then Exit Do
          lFile.Write(lBuffer, 0, lRead)
          lTotal += lRead
          If progress IsNot Nothing Then progress.Report(lTotal)
        Loop
      End Using
      Dim lItem As New T
      Dim lDriveItem = TryCast(lItem, DriveItem)
      If lDriveItem IsNot Nothing Then
        lDriveItem.Id = lTarget
        lDriveItem.Name = Path.GetFileName(lTarget)
        lDriveItem.Size = lTotal
      End If
      Return Task.FromResult(New UploadResult(Of T) With {.UploadSucceeded = True, .ItemResponse = lItem})
    End Function
  End Class

  Public Class ServiceException
    Inherits Exception
    Public Sub New(message As String)
      MyBase.New(message)
    End Sub
  End Class

End Namespace
