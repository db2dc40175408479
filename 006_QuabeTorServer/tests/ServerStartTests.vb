Imports System.IO
Imports Xunit

''' <summary>The start of the server on a root folder, as a process.</summary>
<Collection("Server")>
Public Class ServerStartTests

  <Fact>
  Public Sub StartsOnAFreshRootFolderAndStops()
    Dim lRoot = ServerProcess.CreateRoot()
    Try
      Using lServer = ServerProcess.Start(lRoot)
        ' The fresh repository holds the singletons and root entities the start reads.
        Dim lRepository = Path.Combine(lRoot, "Data", "Repository.db")
        Assert.True(File.Exists(lRepository))
        Assert.Equal(3006009100L, CLng(ServerProcess.QueryScalar(lRepository, "SELECT [Version] FROM [Meta]")))
        For Each lType In {"ServerConfiguration", "InstanceConfiguration", "LicenseConfiguration", "Language", "Workspace", "User"}
          Assert.True(CLng(ServerProcess.QueryScalar(lRepository, "SELECT COUNT(*) FROM [Entity] WHERE [Type]='" & lType & "'")) >= 1, lType)
        Next
        Assert.True(File.Exists(Path.Combine(lRoot, "Data", "AdministratorPassword.txt")))
        ' The management pages answer, and ask for a login.
        Assert.Equal(401, ServerProcess.GetStatus("http://localhost:14999/Management/"))

        Assert.Equal(0, lServer.Stop())
      End Using
      Assert.Equal(0, ServerProcess.GetStatus("http://localhost:14999/Management/"))
    Finally
      ServerProcess.DeleteRoot(lRoot)
    End Try
  End Sub

  <Fact>
  Public Sub ExecuteCommandsRunOnceAndTheirEntitiesSurviveARestart()
    Dim lRoot = ServerProcess.CreateRoot()
    Try
      Using lServer = ServerProcess.Start(lRoot)
        Assert.Equal(0, lServer.Stop())
      End Using
      Dim lRepository = Path.Combine(lRoot, "Data", "Repository.db")
      Dim lUsers = CLng(ServerProcess.QueryScalar(lRepository, "SELECT COUNT(*) FROM [Entity] WHERE [Type]='User'"))

      File.WriteAllLines(Path.Combine(lRoot, "execute.txt"), {"makeonprem", "resethttp", "adduser", "ensureendpoint"})
      Using lServer = ServerProcess.Start(lRoot)
        Assert.False(File.Exists(Path.Combine(lRoot, "execute.txt")))
        Assert.Equal(0, lServer.Stop())
      End Using
      Assert.Equal(lUsers + 1, CLng(ServerProcess.QueryScalar(lRepository, "SELECT COUNT(*) FROM [Entity] WHERE [Type]='User'")))

      ' After a restart the user added before is read back, and the start creates nothing twice.
      Using lServer = ServerProcess.Start(lRoot)
        Assert.Equal(401, ServerProcess.GetStatus("http://localhost:14999/custommdsystem/"))
        Assert.Equal(0, lServer.Stop())
      End Using
      Assert.Equal(lUsers + 1, CLng(ServerProcess.QueryScalar(lRepository, "SELECT COUNT(*) FROM [Entity] WHERE [Type]='User'")))
      Assert.Equal(1L, CLng(ServerProcess.QueryScalar(lRepository, "SELECT COUNT(*) FROM [Entity] WHERE [Type]='ServerConfiguration'")))
    Finally
      ServerProcess.DeleteRoot(lRoot)
    End Try
  End Sub

  <Fact>
  Public Sub AnOlderRepositoryIsUpgradedAndBackedUp()
    Dim lRoot = ServerProcess.CreateRoot()
    Try
      Dim lRepository = Path.Combine(lRoot, "Data", "Repository.db")
      ' A repository one step older than the program: 3.6.8.100.
      Assert.True(QuabeTor.Server.Persistency.RepositoryInitializer.CreateIfMissing(lRepository, 3006008100L))

      Using lServer = ServerProcess.Start(lRoot)
        Assert.Equal(0, lServer.Stop())
      End Using

      Assert.Equal(3006009100L, CLng(ServerProcess.QueryScalar(lRepository, "SELECT [Version] FROM [Meta]")))
      Assert.True(File.Exists(Path.Combine(lRoot, "Data", "Backups", "Repository_3006008100.db")))
    Finally
      ServerProcess.DeleteRoot(lRoot)
    End Try
  End Sub

  <Fact>
  Public Sub WithoutALicenceTheServerStartsAndRunsNoExecution()
    Dim lRoot = ServerProcess.CreateRoot()
    Try
      Using lServer = ServerProcess.Start(lRoot)
        Assert.Equal(0, lServer.Stop())
      End Using
      Dim lLog = String.Join(Environment.NewLine, Directory.GetFiles(Path.Combine(lRoot, "Logs")).Select(Function(f) File.ReadAllText(f)))
      Assert.Contains("The activation code cannot be verified. No license is active.", lLog)
      Assert.Contains("The license of the server is not valid. No executions will be performed.", lLog)
    Finally
      ServerProcess.DeleteRoot(lRoot)
    End Try
  End Sub

End Class
