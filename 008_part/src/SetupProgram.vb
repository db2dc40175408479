Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports QuabeTor.Server
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Persistency

''' <summary>
''' Every member is Shared. The only state is the temp folder name and the last exception, and both
''' live for the whole process.
''' </summary>
Friend Class SetupProgram
	''' <summary>
	''' Holds the GUID string that the shared constructor assigns once. Because it never changes
	''' afterwards, repeated runs in one process reuse the same folder name.
	''' </summary>
	Private Shared ReadOnly Property TempFolderName() As String
		Get
			Return _tempFolderName
		End Get
	End Property

	Private Shared _tempFolderName As String
	''' <summary>
	''' Recomputed on each call, but it always yields the same path because TempFolderName is fixed.
	''' The GUID keeps this folder apart from those of other setup processes.
	''' </summary>
	Private Shared ReadOnly Property TempFolderPath() As String
		Get
			Return Path.Combine(Path.GetTempPath, TempFolderName)
		End Get
	End Property

	''' <summary>
	''' Run resets this to Nothing at the start and sets it when any step throws. A value of Nothing
	''' after Run therefore means the chosen mode finished without an exception.
	''' </summary>
	Friend Shared Property LastException() As Exception
		Get
			Return _lastException
		End Get
		Set(ByVal value As Exception)
			_lastException = value
		End Set
	End Property

	Private Shared _lastException As Exception

	Shared Sub New()
		' A new GUID per process gives each setup run its own scratch folder under the system temp
		' path.
		_tempFolderName = System.Guid.NewGuid.ToString
		LastException = Nothing
	End Sub

	Friend Shared Sub Run()
		' Cleared first so that an exception from an earlier Run in the same process is not
		' mistaken for a failure of this one.
		LastException = Nothing
		Try
			' The folder must exist before SetupState.Run and the mode methods, because the script
			' runners write their files into it through GetTempFilePath.
			If Not Directory.Exists(TempFolderPath) Then
				Directory.CreateDirectory(TempFolderPath)
			End If
			' This must come before the Select, because Mode and every SetupState value read by
			' the mode methods come from it.
			SetupState.Run()
			' A Mode other than these three does nothing, but the temp folder is still created and
			' then removed.
			Select Case SetupState.Mode
				Case InstallMode.Install
					Install()
				Case InstallMode.Upgrade
					Upgrade()
				Case InstallMode.Uninstall
					Uninstall()
			End Select
		Catch ex As Exception
			' The exception is swallowed here, so callers learn of a failure only through
			' LastException.
			LastException = ex
		Finally
			Try
				' Recursively removes every staged script and helper file. A failure here, such as
				' a file still locked by a child process, is ignored so that it never replaces the
				' exception already recorded.
				Directory.Delete(TempFolderPath, True)
			Catch ex As Exception

			End Try
		End Try
	End Sub

	''' <summary>
	''' Runs a fresh install in this order: folders and files, bundled database, configuration
	''' entities, external scripts, service start, registry, then shortcuts. An exception at any
	''' step aborts the rest, and files already written stay on disk.
	''' </summary>
	Private Shared Sub Install()
		Dim repository As Persistency.Repository = Nothing
		Dim administrator As Persistency.Entities.User = Nothing
		Dim serverConfiguration As Persistency.Entities.ServerConfiguration = Nothing
		Dim licenseConfiguration As Persistency.Entities.LicenseConfiguration = Nothing
		Dim instanceConfiguration As Persistency.Entities.InstanceConfiguration = Nothing
		Dim backupConfiguration As Persistency.Entities.BackupConfiguration = Nothing
		Dim wshShell As IWshRuntimeLibrary.WshShell = Nothing
		Dim shortcutName As String = String.Empty
		' Eight random bytes become a 12-character Base64 password. Two full 3-byte groups plus 2
		' leftover bytes give 3 four-character groups, the last ending in one '='.
		Dim randomBytes(7) As Byte
		' Folders are created before extraction because ExtractFiles writes into them.
		EnsureDirectories()
		ExtractFiles()
		' Runs after extraction. It also removes an initial password file left by an earlier
		' install, so the SaaS branch below writes a new one.
		DeleteObsoleteFiles()
		' The persistency assembly and the bundled database are written to disk before a
		' Repository is created on the database.
		File.WriteAllBytes(SetupState.FilePath & "QuabeTor.Server.Persistency.dll", My.Resources.afp)
		' Overwrites any database already at this path with the bundled one. The FirstOrDefault
		' queries below therefore read the bundled LicenseConfiguration, ServerConfiguration,
		' InstanceConfiguration and BackupConfiguration entities.
		File.WriteAllBytes(SetupState.FilePath & "QuabeTor.Server.db4o", My.Resources.abt)
		repository = New Persistency.Repository(SetupState.FilePath & "QuabeTor.Server.db4o")
		' Called after the Repository is constructed; Upgrade keeps the same order.
		Persistency.Model.EntityModel.Initialize()
		' The activation code is written only when ValidationTarget is non-empty; otherwise the
		' bundled license entity is left untouched.
		If SetupState.ValidationTarget <> String.Empty Then
			licenseConfiguration = Enumerable.FirstOrDefault(Of Persistency.Entities.LicenseConfiguration)(repository.QueryEntities(Of Persistency.Entities.LicenseConfiguration)())
			licenseConfiguration.ActivationCode = SetupState.ValidationTarget
			repository.PersistEntity(licenseConfiguration)
		End If
		' The administrator user is created fresh rather than looked up, and it is persisted once
		' its fields are set.
		administrator = New Persistency.Entities.User
		With administrator
			.Name = "Administrator"
			.Type = QuabeTor.Server.Security.UserType.Administrator
			' The Elevation value selects either a Windows account or custom credentials; any
			' other value leaves both flags unset. The custom password is stored through
			' EncryptedString.FromPlainText, never as plain text.
			Select Case SetupState.Elevation
				Case AccountKind.Windows
					.HasWindowsAccount = True
					.WindowsAccountName = SetupState.DomainName
				Case AccountKind.Custom
					.HasCustomCredentials = True
					.CustomUsername = SetupState.DomainName
					.CustomPassword = EncryptedString.FromPlainText(SetupState.DomainPassword)
			End Select
			' Looks up the Language entity by comparing a property, whose name comes from a
			' resource entry, to SetupState.ServiceName. When nothing matches, FirstOrDefault
			' returns Nothing and the user has no language.
			.Language = Enumerable.FirstOrDefault(Of Persistency.Entities.Language)(repository.QueryEntities(Of Persistency.Entities.Language)(New Persistency.Querying.EntityPropertyQueryCondition(ResourceStrings.GetEntry(13136), Persistency.Querying.EntityPropertyQueryOperator.Equals, SetupState.ServiceName)))
		End With
		repository.PersistEntity(administrator)
		' This entity is changed through the With block and the SaaS branch below, and it is
		' persisted only at the end so that endpoint changes from either place are saved together.
		serverConfiguration = Enumerable.FirstOrDefault(Of Persistency.Entities.ServerConfiguration)(repository.QueryEntities(Of Persistency.Entities.ServerConfiguration)())
		With serverConfiguration
			' A null or empty Comment falls back to the local host name, because Dns.GetHostEntry
			' with an empty string resolves the local machine.
			If String.IsNullOrEmpty(SetupState.Comment) Then
				.FullyQualifiedDomainName = System.Net.Dns.GetHostEntry(String.Empty).HostName
			Else
				.FullyQualifiedDomainName = SetupState.Comment
			End If
			.EnableHttp = True
			' RetryCount is used as the HTTP port. The same value is used again in every shortcut
			' URL, so the two stay consistent.
			.HttpPort = SetupState.RetryCount
			' The credentials come from AccountName and AccountPassword, the same pair passed to
			' RunConfigurationTool and RunSetupScript.
			.Credentials = New Persistency.Entities.Credentials
			.Credentials.Type = Persistency.Entities.Credentials.CredentialsType.Custom
			.Credentials.Username = SetupState.AccountName
			.Credentials.Password = EncryptedString.FromPlainText(SetupState.AccountPassword)
			' For any RootPath other than "Free", Windows-authenticated endpoints are removed.
			' ToList takes a snapshot so that Remove does not change the collection being
			' enumerated.
			If SetupState.RootPath <> "Free" Then
				For Each endpoint In .ServiceEndpoints.ToList
					If endpoint.AuthenticationMethod = HttpAuthenticationMethod.Windows Then
						.ServiceEndpoints.Remove(endpoint)
					End If
				Next
			End If
			' DefaultUrlFolder is taken from the first deploy-resource endpoint. If none exists,
			' the bundled value stays, and the SaaS branch may set it again.
			For Each endpoint In .ServiceEndpoints
				If endpoint.ServiceTypeName = "QuabeTor.Server.Service.IWcfDeployResourceService" Then
					.DefaultUrlFolder = endpoint.UrlFolder
					Exit For
				End If
			Next
			' HTTPS is switched on only for a positive TimeoutSeconds, which becomes the HTTPS
			' port. Zero or a negative value keeps the bundled HTTPS settings.
			If SetupState.TimeoutSeconds > 0 Then
				.EnableHttps = True
				.HttpsPort = SetupState.TimeoutSeconds
			End If
			' The certificate thumbprint is overwritten only when LogPath is given.
			If Not String.IsNullOrEmpty(SetupState.LogPath) Then
				.HttpsCertificateThumbprint = SetupState.LogPath
			End If
			' A Flags value of 0 or 1 keeps the bundled executor count. Above 1, the value is
			' capped at the license Tier: Flags 8 with Tier 4 gives 4, and Flags 3 with Tier 4
			' gives 3.
			If SetupState.Flags > 1 Then
				If SetupState.Flags > LicenseInfo.TryLoad(SetupState.ValidationTarget).Tier Then
					.NumberOfExecutors = LicenseInfo.TryLoad(SetupState.ValidationTarget).Tier
				Else
					.NumberOfExecutors = SetupState.Flags
				End If
			End If
			' Uses the culture of the process running setup, not a value from SetupState.
			.DefaultCulture = Globalization.CultureInfo.CurrentCulture
		End With
		instanceConfiguration = Enumerable.FirstOrDefault(Of Persistency.Entities.InstanceConfiguration)(repository.QueryEntities(Of Persistency.Entities.InstanceConfiguration)())
		With instanceConfiguration
			' RootPath selects the edition. Any value other than "SaaS" or "Free" leaves the
			' bundled Edition and SaasAdminPassword unchanged.
			Select Case SetupState.RootPath
				Case "SaaS"
					.Edition = Edition.SaaS
					' The random password is stored encrypted on the entity and also written out
					' in plain text. Upgrade deletes that file later.
					Using randomNumberGenerator As New RNGCryptoServiceProvider
						randomNumberGenerator.GetBytes(randomBytes)
						.SaasAdminPassword = EncryptedString.FromPlainText(Convert.ToBase64String(randomBytes))
						' The file is written to the installation folder, where the cleanup looks
						' for it.
						File.WriteAllText(SetupState.FilePath & "QuabeTor_initialAdminPassword.txt", .SaasAdminPassword.PlainText)
					End Using
					' Each endpoint is added only when no endpoint with that UrlFolder exists, so
					' the bundled endpoints are not duplicated.
					With serverConfiguration
						If Not .ServiceEndpoints.Any(Function(ep) ep.UrlFolder = "QuabeTor.svc") Then
							.ServiceEndpoints.Add(New Persistency.Entities.ServiceEndpoint() With {.UrlFolder = "QuabeTor.svc", .AuthenticationMethod = HttpAuthenticationMethod.None, .ServiceTypeName = "QuabeTor.Server.Service.IWcfEndpointService"})
						End If
						If Not .ServiceEndpoints.Any(Function(ep) ep.UrlFolder = "QuabeTor_rest.svc") Then
							.ServiceEndpoints.Add(New Persistency.Entities.ServiceEndpoint() With {.UrlFolder = "QuabeTor_rest.svc", .AuthenticationMethod = HttpAuthenticationMethod.None, .ServiceTypeName = "QuabeTor.Server.Service.IRestEndpointService"})
						End If
						' All portal endpoints are removed by Id before the ServiceToken portal
						' endpoint is added. A ToList snapshot is iterated so that removal is safe
						' during the loop.
						For Each endpoint In .ServiceEndpoints.Where(Function(ep) ep.UrlFolder = "QuabeTor_portal.svc").ToList
							.ServiceEndpoints.Remove(endpoint.Id)
						Next
						If Not .ServiceEndpoints.Any(Function(ep) ep.UrlFolder = "QuabeTor_portal.svc") Then
							.ServiceEndpoints.Add(New Persistency.Entities.ServiceEndpoint() With {.UrlFolder = "QuabeTor_portal.svc", .AuthenticationMethod = HttpAuthenticationMethod.ServiceToken, .ServiceTypeName = "QuabeTor.Server.Service.IWcfPortalService"})
						End If
						' Deploy-resource endpoints are cleared the same way. When the new one is
						' added, DefaultUrlFolder is pointed at it, replacing the value chosen by
						' the earlier loop.
						For Each endpoint In .ServiceEndpoints.Where(Function(ep) ep.UrlFolder = "QuabeTor_deployResource.svc").ToList
							.ServiceEndpoints.Remove(endpoint.Id)
						Next
						If Not .ServiceEndpoints.Any(Function(ep) ep.UrlFolder = "QuabeTor_deployResource.svc") Then
							.ServiceEndpoints.Add(New Persistency.Entities.ServiceEndpoint() With {.UrlFolder = "QuabeTor_deployResource.svc", .AuthenticationMethod = HttpAuthenticationMethod.ServiceToken, .ServiceTypeName = "QuabeTor.Server.Service.IWcfDeployResourceService"})
							.DefaultUrlFolder = "QuabeTor_deployResource.svc"
						End If
						If Not .ServiceEndpoints.Any(Function(ep) ep.UrlFolder = "QuabeTor_bridge.svc") Then
							.ServiceEndpoints.Add(New Persistency.Entities.ServiceEndpoint() With {.UrlFolder = "QuabeTor_bridge.svc", .AuthenticationMethod = HttpAuthenticationMethod.Bridge, .ServiceTypeName = "QuabeTor.Server.Service.IWcfBridgeService"})
						End If
					End With
					' Backups are configured only for SaaS: keep 3 zipped backups and activate
					' them. The destination keeps the $InstallationDirectory$ token as written
					' rather than a resolved path.
					backupConfiguration = Enumerable.FirstOrDefault(Of Persistency.Entities.BackupConfiguration)(repository.QueryEntities(Of Persistency.Entities.BackupConfiguration)())
					backupConfiguration.NumberOfBackupsToKeep = 3
					backupConfiguration.CompressToZipFiles = True
					backupConfiguration.DestinationDirectoryPath = "$InstallationDirectory$\Backups"
					backupConfiguration.IsActive = True
					repository.PersistEntity(backupConfiguration)
				Case "Free"
					.Edition = Edition.OnPremise
					' The Free edition stores an empty encrypted password. Upgrade regenerates an
					' empty password only for SaaS, so Free keeps it empty.
					.SaasAdminPassword = EncryptedString.FromPlainText(String.Empty)
			End Select
		End With
		' Instance configuration is persisted before server configuration. Both happen before any
		' external script runs, so those scripts see the final database.
		repository.PersistEntity(instanceConfiguration)
		repository.PersistEntity(serverConfiguration)
		' These four steps run in order. Each script throws on a nonzero exit code, which skips
		' the service start, the registry update and the shortcuts.
		RunEndpointScript()
		RunConfigurationTool()
		RunSetupScript()
		StartService()
		' Loads the registry state, records the installation path and marks the product as
		' registered before ResetRegistry applies it.
		With RegistryState.Load()
			.IsRegistered = True
			.RegistryValue = SetupState.FilePath
			.ResetRegistry()
		End With
		shortcutName = "QuabeTor Server Manager"
		wshShell = New IWshRuntimeLibrary.WshShell
		' The shortcut folder lies under CommonApplicationData, so the shortcuts are visible to
		' every user. EnsureDirectory creates it before CreateShortcut saves into it.
		FileHelper.EnsureDirectory(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Start Menu\Programs\QuabeTor\")
		' The result of CreateShortcut is cast to IWshShortcut so that its members are
		' early-bound; the later shortcuts use the returned object directly.
		With CType(wshShell.CreateShortcut(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Start Menu\Programs\QuabeTor\" & shortcutName & ".lnk"), IWshRuntimeLibrary.IWshShortcut)
			.Arguments = String.Empty
			Select Case SetupState.Elevation
				Case AccountKind.Windows
					.TargetPath = "http://" & My.Computer.Name & ":" & SetupState.RetryCount.ToString & "/QuabeTor_portal/index.html?bootstrapper"
				Case AccountKind.Custom
					.TargetPath = "http://" & My.Computer.Name & ":" & SetupState.RetryCount.ToString & "/QuabeTor_portal/index.html#/login?bootstrapper"
			End Select
			.Description = shortcutName
			.IconLocation = SetupState.FilePath & "QuabeTor.Server.Manager.ico"
			.Save()
		End With
		' Three more shortcuts are created for SaaS only. They point at localhost instead of the
		' machine name and share the manager icon extracted earlier.
		If instanceConfiguration.Edition = Edition.SaaS Then
			shortcutName = "QuabeTor Web Portal"
			With wshShell.CreateShortcut(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Start Menu\Programs\QuabeTor\" & shortcutName & ".lnk")
				.Arguments = String.Empty
				.TargetPath = "http://localhost:" & SetupState.RetryCount.ToString & "/QuabeTor_portal/index.html?bootstrapper"
				.Description = shortcutName
				.IconLocation = SetupState.FilePath & "QuabeTor.Server.Manager.ico"
				.Save()
			End With
			shortcutName = "QuabeTor Designer"
			With wshShell.CreateShortcut(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Start Menu\Programs\QuabeTor\" & shortcutName & ".lnk")
				.Arguments = String.Empty
				.TargetPath = "http://localhost:" & SetupState.RetryCount.ToString & "/QuabeTor_portal/index.html#/designer?bootstrapper"
				.Description = shortcutName
				.IconLocation = SetupState.FilePath & "QuabeTor.Server.Manager.ico"
				.Save()
			End With
			' The name and URL tail of this shortcut come from resource entries. The tail is
			' appended directly after the port number.
			shortcutName = ResourceStrings.GetEntry(12587)
			With wshShell.CreateShortcut(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Start Menu\Programs\QuabeTor\" & shortcutName & ".lnk")
				.Arguments = String.Empty
				.TargetPath = "http://localhost:" & SetupState.RetryCount.ToString & ResourceStrings.GetEntry(12597)
				.Description = shortcutName
				.IconLocation = SetupState.FilePath & "QuabeTor.Server.Manager.ico"
				.Save()
			End With
		End If
	End Sub

	''' <summary>
	''' Updates an existing installation. It keeps the existing database (unlike Install, it writes
	''' no bundled copy), rewrites the program files, fills in a SaaS admin password if it is empty,
	''' and restores the service to its earlier running state.
	''' </summary>
	Private Shared Sub Upgrade()
		Dim serviceWasRunning As Boolean = False
		Dim repository As Persistency.Repository = Nothing
		Dim instanceConfiguration As Persistency.Entities.InstanceConfiguration = Nothing
		Dim randomBytes(7) As Byte
		' The earlier state is recorded so that a service stopped before the upgrade stays stopped
		' afterwards.
		serviceWasRunning = IsServiceRunning()
		If serviceWasRunning Then
			StopService()
		End If
		FileHelper.IsFileAccessible(SetupState.FilePath & "QuabeTor.Server.Persistency.dll")
		EnsureDirectories()
		ExtractFiles()
		DeleteObsoleteFiles()
		' Opens the database already in the installation folder, so existing data is kept across
		' the upgrade.
		repository = New Persistency.Repository(SetupState.FilePath & "QuabeTor.Server.db4o")
		Persistency.Model.EntityModel.Initialize()
		instanceConfiguration = Enumerable.FirstOrDefault(Of Persistency.Entities.InstanceConfiguration)(repository.QueryEntities(Of Persistency.Entities.InstanceConfiguration)())
		' Only SaaS instances are touched, and a password is generated only when the stored plain
		' text is null or empty.
		If instanceConfiguration.Edition = Edition.SaaS Then
			With instanceConfiguration
				If String.IsNullOrEmpty(.SaasAdminPassword.PlainText) Then
					Using randomNumberGenerator As New RNGCryptoServiceProvider
						randomNumberGenerator.GetBytes(randomBytes)
						.SaasAdminPassword = EncryptedString.FromPlainText(Convert.ToBase64String(randomBytes))
						File.WriteAllText("QuabeTor_initialAdminPassword.txt", .SaasAdminPassword.PlainText)
					End Using
				End If
			End With
			repository.PersistEntity(instanceConfiguration)
		End If
		' Runs for every edition and removes any initial password file left in the installation
		' folder.
		If File.Exists(SetupState.FilePath & "QuabeTor_initialAdminPassword.txt") Then File.Delete(SetupState.FilePath & "QuabeTor_initialAdminPassword.txt")
		' Reached only when every earlier step succeeded. An exception before this point leaves
		' the service stopped.
		If serviceWasRunning Then StartService()
	End Sub

	''' <summary>
	''' Performs a best-effort removal. Failures while stopping the service or running the migration
	''' are ignored, and so are failures in bridge registration. The folder delete is not wrapped,
	''' so its failure reaches Run and skips the shortcut and registry cleanup.
	''' </summary>
	Private Shared Sub Uninstall()
		Try
			' StopService and the migration share one Try, so a stop failure also skips the
			' migration script.
			StopService()
			FileHelper.IsFileAccessible(SetupState.FilePath & "FileSystemMigrator.dll")
			RunMigrationScript()
		Catch ex As Exception

		End Try
		Try
			' This must run before the installation folder is deleted, because the executable it
			' starts lives in that folder.
			RunBridgeRegistration()
		Catch ex As Exception

		End Try
		' Recursively removes the whole installation folder, including the database.
		Directory.Delete(SetupState.FilePath, True)
		' The Exists check limits the delete to the Web Portal shortcut when it is present.
		If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Start Menu\Programs\QuabeTor\QuabeTor Web Portal.lnk") Then
			File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Microsoft\Windows\Start Menu\Programs\QuabeTor\QuabeTor Web Portal.lnk")
		End If
		Try
			' Uses a new RegistryState instead of RegistryState.Load, clears the registered flag
			' and applies it; any failure is ignored.
			With New RegistryState
				.IsRegistered = False
				.ResetRegistry()
			End With
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Stages a script with two helper files beside it in the temp folder, starts it hidden with
	''' arguments built from resource segments, the credentials and the installation path, and waits
	''' for it to finish. A nonzero exit code throws.
	''' </summary>
	Private Shared Sub RunSetupScript()
		Dim scriptPath As String = String.Empty
		Dim startInfo As ProcessStartInfo = Nothing
		scriptPath = GetTempFilePath(ResourceStrings.GetEntry(3811))
		File.WriteAllBytes(scriptPath, My.Resources.agu)
		File.WriteAllBytes(GetTempFilePath("protobuf-net.dll"), My.Resources.agv)
		File.WriteAllBytes(GetTempFilePath("nuget.exe"), My.Resources.agw)
		startInfo = New ProcessStartInfo
		With startInfo
			.FileName = scriptPath
			' The account name and password pass through EscapeQuotes, so a password such as pa"ss
			' is embedded as pa""ss.
			.Arguments = ResourceStrings.GetEntry(3625) & EscapeQuotes(SetupState.AccountName) & ResourceStrings.GetEntry(3645) & EscapeQuotes(SetupState.AccountPassword) & ResourceStrings.GetEntry(3663) & Space(1) & ResourceStrings.GetEntry(3663) & SetupState.FilePath & ResourceStrings.GetEntry(3661)
			.WindowStyle = ProcessWindowStyle.Hidden
			.CreateNoWindow = True
		End With
		' The Finally block disposes the process even when a nonzero exit code throws.
		Dim setupProcess As Process = Process.Start(startInfo)
		Try
			setupProcess.WaitForExit()
			If setupProcess.ExitCode <> 0 Then
				Throw New Exception("Server Setup Failure. Installer script exited with error " & setupProcess.ExitCode.ToString & ".")
			End If
		Finally
			setupProcess.Dispose()
		End Try
		setupProcess = Nothing
	End Sub

	''' <summary>
	''' Writes the same script resource and helpers as RunSetupScript, but under another file name
	''' and with arguments built only from resource segments and the installation path. A nonzero
	''' exit throws, which Uninstall swallows.
	''' </summary>
	Private Shared Sub RunMigrationScript()
		Dim scriptPath As String = String.Empty
		scriptPath = GetTempFilePath(ResourceStrings.GetEntry(3985))
		File.WriteAllBytes(scriptPath, My.Resources.agu)
		File.WriteAllBytes(GetTempFilePath("protobuf-net.dll"), My.Resources.agv)
		File.WriteAllBytes(GetTempFilePath("nuget.exe"), My.Resources.agw)
		' Using disposes the process even when the exit-code check throws.
		Using migrationProcess As Process = Process.Start(New ProcessStartInfo With {
			.FileName = scriptPath,
			.Arguments = ResourceStrings.GetEntry(4055) & SetupState.FilePath & ResourceStrings.GetEntry(4048),
			.WindowStyle = ProcessWindowStyle.Hidden,
			.CreateNoWindow = True
		})
			migrationProcess.WaitForExit()
			If migrationProcess.ExitCode <> 0 Then
				Throw New Exception("Server Setup Failure. Installer script exited with error " & migrationProcess.ExitCode.ToString & ".")
			End If
		End Using
	End Sub

	''' <summary>
	''' Stages a script with an install.bat beside it and runs it with DefaultFolder and FilePath in
	''' its arguments. The web.config is written only after the script exits with code 0, because a
	''' nonzero exit throws first.
	''' </summary>
	Private Shared Sub RunEndpointScript()
		Dim scriptPath As String = String.Empty
		Dim startInfo As ProcessStartInfo = Nothing
		scriptPath = GetTempFilePath(ResourceStrings.GetEntry(3899))
		File.WriteAllBytes(scriptPath, My.Resources.aaz)
		File.WriteAllBytes(GetTempFilePath("install.bat"), My.Resources.aax)
		startInfo = New ProcessStartInfo
		With startInfo
			.FileName = scriptPath
			.Arguments = ResourceStrings.GetEntry(3930) & SetupState.DefaultFolder & ResourceStrings.GetEntry(3294) & SetupState.FilePath & ResourceStrings.GetEntry(3286)
			.WindowStyle = ProcessWindowStyle.Hidden
			.CreateNoWindow = True
		End With
		Using endpointProcess As Process = Process.Start(startInfo)
			endpointProcess.WaitForExit()
			If endpointProcess.ExitCode <> 0 Then
				Throw New Exception("Server Setup Failure. Installer script exited with error " & endpointProcess.ExitCode.ToString & ".")
			End If
		End Using
		File.WriteAllBytes(SetupState.FilePath & "web.config", My.Resources.aay)
	End Sub

	''' <summary>
	''' Runs an executable from the installation folder and waits for it; its exit code is not
	''' checked. Uninstall calls it before deleting that folder.
	''' </summary>
	Private Shared Sub RunBridgeRegistration()
		Dim startInfo As ProcessStartInfo = Nothing
		startInfo = New ProcessStartInfo
		With startInfo
			.FileName = SetupState.FilePath & "FileSystemMigrator.exe"
			' The two folder values are joined by a space inside one quoted argument, followed by
			' a quoted registry key path and /s.
			.Arguments = "/c """ & SetupState.DefaultFolder & " " & SetupState.FilePath & """ ""Software\QuabeTor\QuabeTorBridge"" /s"
			.WindowStyle = ProcessWindowStyle.Hidden
			.CreateNoWindow = True
		End With
		Using bridgeProcess As Process = Process.Start(startInfo)
			bridgeProcess.WaitForExit()
		End Using
	End Sub

	''' <summary>
	''' Creates fifteen subfolders of the installation path, with names taken from resource entries.
	''' FilePath is concatenated without a separator everywhere, so it is expected to end with one.
	''' </summary>
	Private Shared Sub EnsureDirectories()
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3496))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3490))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3509))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3524))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3549))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3565))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3554))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3581))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3575))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3568))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3334))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3355))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3372))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3380))
		FileHelper.EnsureDirectory(SetupState.FilePath & ResourceStrings.GetEntry(3406))
	End Sub

	''' <summary>
	''' Writes each embedded resource to its path under the installation folder; File.WriteAllBytes
	''' overwrites existing files. Some resources, such as acx and aez, are written twice under
	''' different names.
	''' </summary>
	Private Shared Sub ExtractFiles()
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(3401), My.Resources.ada)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(3439), My.Resources.adb)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2700), My.Resources.abu)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2704), My.Resources.acn)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2741), My.Resources.aco)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2774), My.Resources.afu)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2808), My.Resources.afv)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2582), My.Resources.ags)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2618), My.Resources.abe)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2654), My.Resources.abf)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2662), My.Resources.abh)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2956), My.Resources.abi)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2965), My.Resources.abj)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(3005), My.Resources.abk)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(3008), My.Resources.abl)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(3046), My.Resources.abm)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2831), My.Resources.abn)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2838), My.Resources.abo)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2878), My.Resources.abp)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2882), My.Resources.abq)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2915), My.Resources.acv)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2220), My.Resources.acw)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2247), My.Resources.abr)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2259), My.Resources.aby)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2294), My.Resources.abx)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2070), My.Resources.abz)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2101), My.Resources.abv)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2153), My.Resources.abw)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2461), My.Resources.afo)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2468), My.Resources.afk)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2506), My.Resources.afl)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2517), My.Resources.afn)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2557), My.Resources.afm)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2335), My.Resources.aca)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2340), My.Resources.acb)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2382), My.Resources.acc)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2386), My.Resources.acd)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2419), My.Resources.ace)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1685), My.Resources.acf)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1742), My.Resources.acg)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1744), My.Resources.ach)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1785), My.Resources.aci)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1557), My.Resources.acj)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1615), My.Resources.ack)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1640), My.Resources.acl)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1933), My.Resources.acq)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1942), My.Resources.acm)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1981), My.Resources.abs)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2013), My.Resources.acp)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(2026), My.Resources.acx)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1801), My.Resources.acy)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1831), My.Resources.adc)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1882), My.Resources.ade)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1910), My.Resources.adf)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1190), My.Resources.adh)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1238), My.Resources.adg)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1051), My.Resources.adi)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1114), My.Resources.adk)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1412), My.Resources.adj)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1475), My.Resources.adl)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1284), My.Resources.adm)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1357), My.Resources.ado)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1379), My.Resources.adn)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(682), My.Resources.adp)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(709), My.Resources.adq)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(758), My.Resources.adv)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(556), My.Resources.adr)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(599), My.Resources.ads)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(927), My.Resources.adt)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(973), My.Resources.adu)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(1021), My.Resources.adw)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(808), My.Resources.adx)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(850), My.Resources.aea)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(136), My.Resources.adz)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(198), My.Resources.aeb)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(251), My.Resources.aed)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(28), My.Resources.aec)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(58), My.Resources.aee)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(85), My.Resources.aef)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(412), My.Resources.aeg)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(458), My.Resources.aeh)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(505), My.Resources.aei)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(298), My.Resources.aej)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(349), My.Resources.aek)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7838), My.Resources.ael)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7858), My.Resources.aen)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7894), My.Resources.aem)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7927), My.Resources.aeo)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7721), My.Resources.aep)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7749), My.Resources.aer)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7806), My.Resources.aeq)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(8083), My.Resources.aes)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(8158), My.Resources.aet)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(8183), My.Resources.aeu)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7972), My.Resources.aev)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(8002), My.Resources.aew)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(8056), My.Resources.aey)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7324), My.Resources.aez)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7329), My.Resources.afa)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7370), My.Resources.afc)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7379), My.Resources.afb)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7181), My.Resources.afd)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7207), My.Resources.afe)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7221), My.Resources.aff)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7232), My.Resources.afg)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7295), My.Resources.afh)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7579), My.Resources.ady)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7628), My.Resources.afj)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7634), My.Resources.afi)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7669), My.Resources.aft)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7449), My.Resources.aex)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7456), My.Resources.afw)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7492), My.Resources.afx)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7546), My.Resources.afy)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6821), My.Resources.aga)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6853), My.Resources.afz)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6904), My.Resources.age)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6687), My.Resources.agb)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6732), My.Resources.agc)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6763), My.Resources.agd)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7068), My.Resources.agf)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7092), My.Resources.agg)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7144), My.Resources.agh)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6917), My.Resources.agi)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6961), My.Resources.agj)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(7013), My.Resources.agk)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6297), My.Resources.agl)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6320), My.Resources.agm)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6354), My.Resources.agn)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6149), My.Resources.ago)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6180), My.Resources.agp)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6217), My.Resources.agq)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6250), My.Resources.agr)
		' FileMode.Create truncates an existing file. This resource is written through its own
		' Save method instead of as a byte array.
		Using stream As New FileStream(SetupState.FilePath & ResourceStrings.GetEntry(6536), FileMode.Create)
			My.Resources.aba.Save(stream)
		End Using
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6552), My.Resources.act)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6583), My.Resources.acu)
		' Recreates one folder, writes a zip archive, extracts it and deletes the archive.
		' ZipFile.ExtractToDirectory throws if a file it would create already exists in the
		' destination.
		FileHelper.RecreateDirectory(SetupState.FilePath & ResourceStrings.GetEntry(6637))
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6627), My.Resources.abg)
		ZipFile.ExtractToDirectory(SetupState.FilePath & ResourceStrings.GetEntry(6627), SetupState.FilePath & ResourceStrings.GetEntry(6641))
		File.Delete(SetupState.FilePath & ResourceStrings.GetEntry(6627))
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6404), My.Resources.acr)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6458), My.Resources.acs)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(6483), My.Resources.acx)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(5770), My.Resources.aez)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(5803), My.Resources.afq)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(5841), My.Resources.afr)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(5656), My.Resources.afs)
		File.WriteAllBytes(SetupState.FilePath & ResourceStrings.GetEntry(5720), My.Resources.acz)
	End Sub

	''' <summary>
	''' Removes the initial password file and four debug symbol files. Each is checked first, so a
	''' missing file is not an error.
	''' </summary>
	Private Shared Sub DeleteObsoleteFiles()
		If File.Exists(SetupState.FilePath & "QuabeTor_initialAdminPassword.txt") Then
			File.Delete(SetupState.FilePath & "QuabeTor_initialAdminPassword.txt")
		End If
		If File.Exists(SetupState.FilePath & "QuabeTor.Server.pdb") Then
			File.Delete(SetupState.FilePath & "QuabeTor.Server.pdb")
		End If
		If File.Exists(SetupState.FilePath & "QuabeTor.Server.Persistency.pdb") Then
			File.Delete(SetupState.FilePath & "QuabeTor.Server.Persistency.pdb")
		End If
		If System.IO.File.Exists(SetupState.FilePath & "QuabeTor.Server.Features.Email.Service.pdb") Then
			System.IO.File.Delete(SetupState.FilePath & "QuabeTor.Server.Features.Email.Service.pdb")
		End If
		If System.IO.File.Exists(SetupState.FilePath & "QuabeTor.Server.Monitoring.Commands.pdb") Then
			System.IO.File.Delete(SetupState.FilePath & "QuabeTor.Server.Monitoring.Commands.pdb")
		End If
	End Sub

	''' <summary>
	''' Joins a file name onto the GUID temp folder, which exists only while Run is executing.
	''' </summary>
	Private Shared Function GetTempFilePath(ByVal fileName As String) As String
		Return Path.Combine(TempFolderPath, fileName)
	End Function

	''' <summary>
	''' Doubles each quote character, so the value 'a"b' becomes 'a""b'.
	''' </summary>
	Private Shared Function EscapeQuotes(ByVal value As String) As String
		Return value.Replace("""", """""")
	End Function

	''' <summary>
	''' Refresh fetches the current status. Only Running counts, so a service that is starting or
	''' pausing is reported as not running and Upgrade will not restart it.
	''' </summary>
	Private Shared Function IsServiceRunning() As Boolean
		Using controller As New ServiceController(SetupState.DefaultTitle)
			With controller
				.Refresh()
				Select Case .Status
					Case ServiceControllerStatus.Running
						Return True
					Case Else
						Return False
				End Select
			End With
		End Using
	End Function

	''' <summary>
	''' Does nothing if the service is already running. WaitForStatus without a timeout blocks until
	''' the service reaches Running.
	''' </summary>
	Private Shared Sub StartService()
		Dim controller As ServiceController = Nothing
		controller = New ServiceController(SetupState.DefaultTitle)
		Try
			controller.Refresh()
			If controller.Status <> ServiceControllerStatus.Running Then
				controller.Start()
				controller.WaitForStatus(ServiceControllerStatus.Running)
			End If
		Finally
			controller.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Does nothing if the service is already stopped. Otherwise it blocks without a timeout until
	''' the service reaches Stopped.
	''' </summary>
	Private Shared Sub StopService()
		Dim controller As ServiceController = Nothing
		controller = New ServiceController(SetupState.DefaultTitle)
		Try
			controller.Refresh()
			If controller.Status <> ServiceControllerStatus.Stopped Then
				controller.Stop()
				controller.WaitForStatus(ServiceControllerStatus.Stopped)
			End If
		Finally
			controller.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Hands an embedded executable to ProcessRunner with arguments built from resource segments
	''' and the quote-escaped account name and password.
	''' </summary>
	Private Shared Sub RunConfigurationTool()
		ProcessRunner.RunBytesAsProcess(My.Resources.agt, ResourceStrings.GetEntry(5889) & EscapeQuotes(SetupState.AccountName) & ResourceStrings.GetEntry(5937) & EscapeQuotes(SetupState.AccountPassword) & ResourceStrings.GetEntry(5965))
	End Sub

End Class
