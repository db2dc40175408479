Imports System.IO
Imports Xunit

''' <summary>
''' Uninstall through SetupProgram.Run: the registered folder and its registration are removed,
''' while the steps that need the service or the bundled tools fail quietly.
''' </summary>
Public Class UninstallTests

    <Fact>
    Public Sub Uninstall_RemovesTheFolderAndTheRegistration()
        Dim root As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(root)
        File.WriteAllText(root & "QuabeTor.Server.db4o", String.Empty)
        With New RegistryState
            .IsRegistered = True
            .RegistryValue = root
            .ResetRegistry()
        End With
        SetupState.UseInstalledPath()
        SetupProgram.Run()
        Assert.Null(SetupProgram.LastException)
        Assert.False(Directory.Exists(root))
        Assert.False(RegistryState.Load().IsRegistered)
    End Sub
End Class
