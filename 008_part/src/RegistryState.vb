Imports Microsoft.Win32

''' <summary>
''' What the registry records of an installation: whether it is installed, its folder and the
''' version that installed it. The values sit under HKEY_LOCAL_MACHINE\Software\(service name).
''' </summary>
Friend Class RegistryState
    Friend Property IsRegistered As Boolean = False
    ''' <summary>
    ''' The installation folder.
    ''' </summary>
    Friend Property RegistryValue As String = String.Empty
    ''' <summary>
    ''' The version of the setup that wrote the entry, as AppInfo.VersionNumber gives it.
    ''' </summary>
    Friend Property Version As Long = 0

    Private Shared ReadOnly Property KeyPath As String
        Get
            Return "Software\" & SetupState.DefaultTitle
        End Get
    End Property

    ''' <summary>
    ''' A missing key reads as not registered.
    ''' </summary>
    Friend Shared Function Load() As RegistryState
        Dim state As New RegistryState
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(KeyPath)
            If key IsNot Nothing Then
                state.IsRegistered = CInt(key.GetValue("Installed", 0)) = 1
                state.RegistryValue = CStr(key.GetValue("Path", String.Empty))
                state.Version = CLng(key.GetValue("Version", 0L))
            End If
        End Using
        Return state
    End Function

    ''' <summary>
    ''' Writes the entry for a registered installation with this setup's version, and removes it
    ''' otherwise.
    ''' </summary>
    Friend Sub ResetRegistry()
        If Me.IsRegistered Then
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(KeyPath)
                key.SetValue("Installed", 1, RegistryValueKind.DWord)
                key.SetValue("Path", Me.RegistryValue)
                key.SetValue("Version", AppInfo.VersionNumber, RegistryValueKind.QWord)
            End Using
        Else
            Registry.LocalMachine.DeleteSubKeyTree(KeyPath, False)
        End If
    End Sub
End Class
