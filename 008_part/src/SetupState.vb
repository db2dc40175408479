Imports System.IO
Imports System.Text

''' <summary>
''' What the setup is told, by its pages or by the silent arguments, and what it does with it.
''' </summary>
Friend Class SetupState
    Friend Shared Property Mode As InstallMode = InstallMode.Install
    ''' <summary>
    ''' Lets an upgrade install the version that is already installed (/merge).
    ''' </summary>
    Friend Shared Property AllowSameVersion As Boolean = False
    ''' <summary>
    ''' The edition or database kind chosen ("Free", "SaaS", "Server", "dbDefault", "dbOther").
    ''' </summary>
    Friend Shared Property RootPath As String = String.Empty
    ''' <summary>
    ''' The installation folder. Run makes it end with a backslash, because files are named by
    ''' appending to it.
    ''' </summary>
    Friend Shared Property FilePath As String = String.Empty
    ''' <summary>
    ''' The Windows account the service runs as, and its password.
    ''' </summary>
    Friend Shared Property AccountName As String = String.Empty
    Friend Shared Property AccountPassword As String = String.Empty
    ''' <summary>
    ''' The administrator: a Windows account name or a user name with its password.
    ''' </summary>
    Friend Shared Property DomainName As String = String.Empty
    Friend Shared Property DomainPassword As String = String.Empty
    Friend Shared Property Elevation As AccountKind = AccountKind.Windows
    ''' <summary>
    ''' The name of the administrator's language.
    ''' </summary>
    Friend Shared Property ServiceName As String = String.Empty
    ''' <summary>
    ''' The HTTP port.
    ''' </summary>
    Friend Shared Property RetryCount As Integer = 0
    ''' <summary>
    ''' The HTTPS port; 0 leaves HTTPS off.
    ''' </summary>
    Friend Shared Property TimeoutSeconds As Integer = 0
    ''' <summary>
    ''' The thumbprint of the HTTPS certificate.
    ''' </summary>
    Friend Shared Property LogPath As String = String.Empty
    ''' <summary>
    ''' The server's fully qualified domain name; empty asks DNS.
    ''' </summary>
    Friend Shared Property Comment As String = String.Empty
    ''' <summary>
    ''' The number of executors.
    ''' </summary>
    Friend Shared Property Flags As Short = 0
    ''' <summary>
    ''' The licence key.
    ''' </summary>
    Friend Shared Property ValidationTarget As String = String.Empty

    ''' <summary>
    ''' The name of the service, which also names its registry key and default folder: the setup's
    ''' assembly name.
    ''' </summary>
    Friend Shared ReadOnly Property DefaultTitle As String
        Get
            Return GetType(SetupState).Assembly.GetName.Name
        End Get
    End Property

    Friend Shared ReadOnly Property DefaultFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), DefaultTitle) & "\"
        End Get
    End Property

    ''' <summary>
    ''' A new installation into the default folder.
    ''' </summary>
    Friend Shared Sub SetModeDefault()
        Mode = InstallMode.Install
        FilePath = DefaultFolder
    End Sub

    ''' <summary>
    ''' An upgrade of the registered installation, in its folder.
    ''' </summary>
    Friend Shared Sub UseUpgradePath()
        Mode = InstallMode.Upgrade
        FilePath = GetInstalledPath()
    End Sub

    ''' <summary>
    ''' The removal of the registered installation.
    ''' </summary>
    Friend Shared Sub UseInstalledPath()
        Mode = InstallMode.Uninstall
        FilePath = GetInstalledPath()
    End Sub

    Private Shared Function GetInstalledPath() As String
        With RegistryState.Load()
            If Not .IsRegistered Then Throw New Exception("No installation is registered on this computer.")
            Return .RegistryValue
        End With
    End Function

    ''' <summary>
    ''' Checks the folder and, for an upgrade, the installed version, before SetupProgram starts.
    ''' </summary>
    Friend Shared Sub Run()
        If Not FileHelper.IsValidPath(FilePath) OrElse FilePath = String.Empty Then Throw New Exception("The installation folder '" & FilePath & "' is not valid.")
        If Not FilePath.EndsWith("\") Then FilePath &= "\"
        If Mode = InstallMode.Upgrade Then
            Dim installedVersion As Long = RegistryState.Load().Version
            If installedVersion > AppInfo.VersionNumber Then Throw New Exception("A newer version is installed.")
            If installedVersion = AppInfo.VersionNumber AndAlso Not AllowSameVersion Then Throw New Exception("Version " & AppInfo.VersionString & " is installed already. Start the setup with /merge to install it again.")
        End If
    End Sub

    ''' <summary>
    ''' The service account must exist as a user and be able to log on as a service.
    ''' </summary>
    Friend Shared Sub EnsureServiceAccount(name As String, password As String)
        Dim sid(255) As Byte
        Dim sidLength As Integer = sid.Length
        Dim domain As New StringBuilder(256)
        Dim domainLength As Integer = domain.Capacity
        Dim sidUse As NativeMethods.SidNameUse
        RequireNonEmptyCredentials(name, password)
        RequireQualifiedName(name)
        If Not NativeMethods.LookupAccountName(Nothing, name, sid, sidLength, domain, domainLength, sidUse) OrElse sidUse <> NativeMethods.SidNameUse.SidTypeUser Then
            Throw New Exception("The service account '" & name & "' was not found.")
        End If
        LogOn(name, password, NativeMethods.LogonType.Service, "The service account cannot log on as a service. Check its password and its right to log on as a service.")
    End Sub

    ''' <summary>
    ''' The administrator's Windows account must log on with the password given.
    ''' </summary>
    Friend Shared Sub CheckLocalCredentials(name As String, password As String)
        RequireNonEmptyCredentials(name, password)
        RequireQualifiedName(name)
        LogOn(name, password, NativeMethods.LogonType.Network, "The administrator account cannot log on with this password.")
    End Sub

    Friend Shared Sub RequireNonEmptyCredentials(name As String, password As String)
        If String.IsNullOrEmpty(name) Then Throw New Exception("Please enter a user name.")
        If String.IsNullOrEmpty(password) Then Throw New Exception("Please enter a password.")
    End Sub

    ''' <summary>
    ''' Windows account names are written CONTEXT\name or name@CONTEXT.
    ''' </summary>
    Private Shared Sub RequireQualifiedName(name As String)
        If Not (name.Contains("\") OrElse name.Contains("@")) Then Throw New Exception("The account name must be in CONTEXT\accountname or accountname@CONTEXT format.")
    End Sub

    Private Shared Sub LogOn(name As String, password As String, type As NativeMethods.LogonType, message As String)
        Dim token As IntPtr = IntPtr.Zero
        Dim user As String = name
        Dim domain As String = "."
        If name.Contains("\") Then
            domain = name.Substring(0, name.IndexOf("\"))
            user = name.Substring(name.IndexOf("\") + 1)
        ElseIf name.Contains("@") Then
            user = name.Substring(0, name.IndexOf("@"))
            domain = name.Substring(name.IndexOf("@") + 1)
        End If
        If NativeMethods.LogonUser(user, domain, password, type, NativeMethods.LogonProvider.Default, token) = 0 Then Throw New Exception(message)
        NativeMethods.CloseHandle(token)
    End Sub
End Class
