Imports System.IO
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports Xunit

''' <summary>
''' Initializes the runtime once in this process on a fresh root folder, as its start does before
''' the services (no HTTP port is taken), so that the repository can be used directly.
''' </summary>
Public Class RuntimeFixture
  Implements IDisposable

  Public ReadOnly Property Root As String

  Public Sub New()
    ' The runtime is static: every test class of the process shares one root, removed at exit.
    If RuntimeContext.Repository Is Nothing Then
      Dim lRoot = ServerProcess.CreateRoot()
      RuntimeContext.Initialize(RuntimeType.HostApplication, lRoot)
      AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() ServerProcess.DeleteRoot(lRoot)
    End If
    Root = RuntimeContext.RootDirectoryPath
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
  End Sub
End Class

''' <summary>The rules the core rests on: reading back, querying, cascaded deletion, validation.</summary>
<Collection("Server")>
Public Class RepositoryRulesTests
  Implements IClassFixture(Of RuntimeFixture)

  Private ReadOnly _Fixture As RuntimeFixture

  Public Sub New(pFixture As RuntimeFixture)
    _Fixture = pFixture
  End Sub

  Private ReadOnly Property Repository As Repository
    Get
      Return RuntimeContext.Repository
    End Get
  End Property

  <Fact>
  Public Sub APersistedEntityIsReadBackByAnotherRepositoryOnTheSameFile()
    Dim lName = "Variable " & Guid.NewGuid().ToString("N")
    Dim lCalendar As New Calendar With {.Name = lName, .DateTimes = {New DateTime(2026, 12, 24)}}
    Assert.True(Repository.PersistEntity(lCalendar).Success)

    ' A second repository on the file reads from the database, as after a restart.
    Dim lReopened As New Repository(RuntimeContext.RepositoryPath)
    Dim lRead = lReopened.QueryEntity(Of Calendar)(lCalendar.Id)
    Assert.NotNull(lRead)
    Assert.Equal(lName, lRead.Name)
    Assert.Equal({New DateTime(2026, 12, 24)}, lRead.DateTimes)
  End Sub

  <Fact>
  Public Sub QueriesFilterOnIndexedProperties()
    Dim lPrefix = Guid.NewGuid().ToString("N")
    For Each lSuffix In {"A", "B", "C"}
      Assert.True(Repository.PersistEntity(New Calendar With {.Name = lPrefix & lSuffix, .DateTimes = {}}).Success)
    Next

    Dim lFound = Repository.QueryEntities(Of Calendar)(New EntityPropertyQueryCondition("Name", EntityPropertyQueryOperator.Equals, lPrefix & "B"))
    Assert.Single(lFound)
    Assert.Equal(lPrefix & "B", lFound.First().Name)
    Assert.Equal(3, Repository.QueryEntities(Of Calendar)().Where(Function(q) q.Name.StartsWith(lPrefix)).Count())
  End Sub

  <Fact>
  Public Sub DeletingAWorkspaceDeletesItsEntities()
    Dim lWorkspace As New Workspace With {.Name = "Workspace " & Guid.NewGuid().ToString("N")}
    Assert.True(Repository.PersistEntity(lWorkspace).Success)
    Dim lUser As New User With {.Name = "User " & Guid.NewGuid().ToString("N"), .Type = QuabeTor.Server.Security.UserType.StandardUser, .Language = Repository.QueryEntities(Of Language)().First()}
    Assert.True(Repository.PersistEntity(lUser).Success)
    Dim lAuthorization As New WorkspaceAuthorization With {.Workspace = lWorkspace, .UserContainer = lUser, .Permissions = {}}
    Dim lResult = Repository.PersistEntity(lAuthorization)
    Assert.True(lResult.Success, lResult.Type.ToString())

    Assert.True(Repository.DeleteEntity(lWorkspace).Success)

    ' The authorization belongs to the workspace and goes with it; the user stays.
    Assert.Null(Repository.QueryEntity(Of WorkspaceAuthorization)(lAuthorization.Id))
    Assert.Null(Repository.QueryEntity(Of Workspace)(lWorkspace.Id))
    Assert.NotNull(Repository.QueryEntity(Of User)(lUser.Id))
  End Sub

  <Fact>
  Public Sub AReferencedEntityIsNotDeleted()
    Dim lLanguage As New Language With {.Code = "x" & Guid.NewGuid().ToString("N").Substring(0, 6), .Name = "Test"}
    Assert.True(Repository.PersistEntity(lLanguage).Success)
    Dim lUser As New User With {.Name = "User " & Guid.NewGuid().ToString("N"), .Type = QuabeTor.Server.Security.UserType.StandardUser, .Language = lLanguage}
    Dim lResult = Repository.PersistEntity(lUser)
    Assert.True(lResult.Success, lResult.Type.ToString())

    Dim lDeletion = Repository.DeleteEntity(lLanguage)
    Assert.False(lDeletion.Success)
    Assert.Equal(RepositoryOperationResult.RepositoryOperationResultType.EntityCannotBeDeletedDueToReference, lDeletion.Type)
    Assert.NotNull(Repository.QueryEntity(Of Language)(lLanguage.Id))
  End Sub

  <Fact>
  Public Sub AnInvalidEntityIsNotStored()
    Dim lCalendar As New Calendar With {.Name = String.Empty, .DateTimes = {}}
    Dim lResult = Repository.PersistEntity(lCalendar)
    Assert.False(lResult.Success)
    Assert.Equal(RepositoryOperationResult.RepositoryOperationResultType.EntityValidationFailed, lResult.Type)
    Assert.Null(Repository.QueryEntity(Of Calendar)(lCalendar.Id))
  End Sub

  ''' <summary>A plan started on a day that a shorter month lacks comes back to that day after it.</summary>
  <Fact>
  Public Sub AMonthlyOrQuarterlyPlanKeepsItsDayAfterAShortMonth()
    Dim lMonthly As New ExecutionFrequency With {.Type = ExecutionFrequency.ExecutionFrequencyType.Monthly}
    Assert.Equal(New DateTime(2025, 3, 31, 8, 0, 0), lMonthly.CalculateNextExecutionDateTime(New DateTime(2025, 1, 31, 8, 0, 0), New DateTime(2025, 2, 28, 8, 0, 0)))
    Dim lQuarterly As New ExecutionFrequency With {.Type = ExecutionFrequency.ExecutionFrequencyType.Quarterly}
    Assert.Equal(New DateTime(2026, 5, 30, 8, 0, 0), lQuarterly.CalculateNextExecutionDateTime(New DateTime(2025, 11, 30, 8, 0, 0), New DateTime(2026, 2, 28, 8, 0, 0)))
  End Sub

  <Fact>
  Public Sub AnEntityPatchedFromItsClientCopyKeepsItsSecretAndTakesANewOne()
    Dim lUser As New User With {.Name = "Ann", .HasCustomCredentials = True, .CustomUsername = "ann", .CustomPassword = QuabeTor.Server.Data.EncryptedString.FromPlainText("first")}
    Dim lStructure = DirectCast(QuabeTor.Server.Interop.InteropConverter.ConvertToInteropStructure(lUser), QuabeTor.Interop.UserStructure)
    QuabeTor.Server.Interop.InteropConverter.PatchEntityFromInteropStructure(lStructure, lUser)
    Assert.Equal("first", lUser.CustomPassword.PlainText)
    lStructure.CustomPassword = "second"
    QuabeTor.Server.Interop.InteropConverter.PatchEntityFromInteropStructure(lStructure, lUser)
    Assert.Equal("second", lUser.CustomPassword.PlainText)
  End Sub

  ''' <summary>A thread that the engine creates keeps its parent (whose workspace and execution it reads) until it starts.</summary>
  <Fact>
  Public Sub AThreadKeepsItsParentWhileAnotherIsCreatedBeforeItStarts()
    Dim lFirst = QuabeTor.Server.Threading.ThreadSupporter.CreateThread(Sub() Return)
    QuabeTor.Server.Threading.ThreadSupporter.CreateThread(Sub() Return)
    Assert.Same(System.Threading.Thread.CurrentThread, QuabeTor.Server.Threading.ThreadSupporter.GetParentThread(lFirst))
  End Sub

  ''' <summary>A user's access key keeps a name with a character beyond the basic plane (U+20BB7, as in Yoshida).</summary>
  <Fact>
  Public Sub AnAccessKeyKeepsTheUsername()
    Dim lUsername = Char.ConvertFromUtf32(&H20BB7) & "da"
    Assert.Equal(lUsername, Credentials.FromAccessKey(Credentials.CreateAccessKey(Credentials.CredentialsType.Custom, lUsername, "secret")).Username)
  End Sub

  <Fact>
  Public Sub NoActivationCodeGivesALicence()
    Assert.Null(QuabeTor.Server.Licensing.License.FromActivationCode("AAAA-BBBB-CCCC-DDDD"))
    Assert.Null(QuabeTor.Server.Licensing.License.FromActivationCode(String.Empty))
    Dim lConfiguration = Repository.QueryEntities(Of LicenseConfiguration)().Single()
    lConfiguration.ActivationCode = "AAAA-BBBB-CCCC-DDDD"
    Assert.True(Repository.PersistEntity(lConfiguration).Success)
    Assert.Null(RuntimeContext.GetLicense())
  End Sub

End Class
