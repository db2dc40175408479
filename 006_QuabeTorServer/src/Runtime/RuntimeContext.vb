' Holds the server's process-wide shared state and drives its start-up, restart and shutdown.
' StartRuntime calls Initialize, which sets the root folder, resets the temporary area, loads an
' optional plugin, sets up the models and library licences, creates, upgrades and reopens the
' repository, runs one-off commands from execute.txt, and then caches configuration and sets
' network defaults. After that, the backup and execution engines start and StartServices builds
' the HTTP endpoints and starts the HTTP server. StopRuntime and RestartRuntime undo these steps
' and choose how the process comes back based on the runtime type. Repository, Credentials and
' InstanceConfiguration hold real data only after Initialize has run.
Imports System.Diagnostics.Process
Imports System.IO
Imports System.Reflection
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Connectors.QlikView
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Json
Imports QuabeTor.Server.Licensing
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Platform.Windows
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Services.Designer
Imports QuabeTor.Server.Services.Deployment
Imports QuabeTor.Server.Services.Metrics
Imports QuabeTor.Server.Services.Management
Imports QuabeTor.Server.Services.TextOutput
Imports QuabeTor.Server.Styling.Model
Imports QuabeTor.Server.Text
Imports QuabeTor.Server.Web


Namespace Runtime
	Class RuntimeContext

		''' <summary>
		''' Defaults to Service until Initialize sets it. StopRuntime and RestartRuntime branch on
		''' this value to decide whether to exit and how to relaunch.
		''' </summary>
		Private Shared m_Type As RuntimeType = RuntimeType.Service

		''' <summary>
		''' A new GUID is created once per process. TemporaryDataDirectoryPath uses it to give each
		''' run its own folder under Temp.
		''' </summary>
		Friend Shared ReadOnly Property Id As System.Guid = System.Guid.NewGuid
		Friend Shared ReadOnly Property OidcLogWriter As New QuabeTor.Server.Logging.RawLogWriter("OpenId")
		Friend Shared ReadOnly Property LogWriter As New QuabeTor.Server.Logging.RawLogWriter("RuntimeContext")
		''' <summary>
		''' An empty string means the caption has not been worked out yet. VersionCaption fills it
		''' on first use.
		''' </summary>
		Private Shared Property CachedVersionCaption As String = ""
		Private Shared m_EnableDebugMode As Boolean = False
		''' <summary>
		''' Starts as a fresh, unstored instance, so reads before Initialize get an object rather
		''' than Nothing. Initialize replaces it with the stored configuration after execute.txt has
		''' run.
		''' </summary>
		Private Shared m_InstanceConfiguration As New QuabeTor.Server.Persistency.Entities.InstanceConfiguration
		Private Shared m_RootDirectoryPath As String = System.String.Empty
		Private Shared m_Credentials As QuabeTor.Server.Persistency.Entities.Credentials = Nothing
		Private Shared m_Repository As QuabeTor.Server.Persistency.Repository = Nothing
		''' <summary>
		''' Set to True only while the fixrelations command re-persists every root entity. It is
		''' reset in a Finally block, so it does not stay raised if that command throws.
		''' </summary>
		Private Shared m_PersistIfEqual As Boolean = False
		Private Shared ReadOnly m_BackupEngine As QuabeTor.Server.Backup.BackupEngine = New QuabeTor.Server.Backup.BackupEngine
		Private Shared ReadOnly m_ExecutionEngine As QuabeTor.Server.Execution.ExecutionEngine = New QuabeTor.Server.Execution.ExecutionEngine
		''' <summary>
		''' Language dictionaries are cached per code and created lazily by GetLanguageDictionary
		''' under the collection's lock. Entries are never removed.
		''' </summary>
		Private Shared ReadOnly Property CachedLanguageDictionariesByCode As QuabeTor.Server.Collections.ConcurrentDictionary(Of String, QuabeTor.Server.Localization.LanguageDictionary) = New QuabeTor.Server.Collections.ConcurrentDictionary(Of String, QuabeTor.Server.Localization.LanguageDictionary)
		Friend Shared ReadOnly Property ComputerName As String = My.Computer.Name
		''' <summary>
		''' Holds the endpoints StartServices last registered. GetService searches this list, and
		''' both places touch it only under its CreateLock.
		''' </summary>
		Private Shared ReadOnly Property ServiceEndpointConfigurations As QuabeTor.Server.Collections.ConcurrentList(Of QuabeTor.Server.Http.HttpServiceEndpointConfiguration) = New QuabeTor.Server.Collections.ConcurrentList(Of HttpServiceEndpointConfiguration)
		Private Shared m_PluginAssembly As System.Reflection.Assembly = Nothing

		Friend Shared Property Type As QuabeTor.Server.Runtime.RuntimeType
			Get
				Return m_Type
			End Get
			Private Set(value As QuabeTor.Server.Runtime.RuntimeType)
				m_Type = value
			End Set
		End Property

		Friend Shared Property EnableDebugMode As Boolean
			Get
				Return m_EnableDebugMode
			End Get
			Private Set(value As Boolean)
				m_EnableDebugMode = value
			End Set
		End Property

		Public Shared ReadOnly Property IsDebugModeEnabled As Boolean
			Get
				' True if either the server configuration flag loaded by Initialize or the feature
				' flag is set. The browser logging choice in Initialize depends on this combined
				' value.
				Return m_EnableDebugMode OrElse QuabeTor.Server.FeatureFlags.FeatureFlagService.Instance.EnableDebugMode
			End Get
		End Property

		Friend Shared ReadOnly Property VersionCaption As String
			Get
				' If the informational version matches the four-part assembly version, a caption
				' is built from the parts. Otherwise the informational version is used as it
				' stands. If that attribute is missing, the caption stays empty, so the check runs
				' again on every read and an empty string is returned.
				If CachedVersionCaption = String.Empty Then
					Dim lAssembly As System.Reflection.Assembly = Nothing
					Dim lInformationalVersion As String = String.Empty
					Dim lAssemblyInformationalVersionAttribute As System.Reflection.AssemblyInformationalVersionAttribute = Nothing

					lAssembly = System.Reflection.Assembly.GetExecutingAssembly
					lAssemblyInformationalVersionAttribute = System.Reflection.CustomAttributeExtensions.GetCustomAttribute(Of System.Reflection.AssemblyInformationalVersionAttribute)(lAssembly)
					If lAssemblyInformationalVersionAttribute IsNot Nothing Then
						lInformationalVersion = lAssemblyInformationalVersionAttribute.InformationalVersion
					End If

					If lAssembly.GetName.Version.ToString = lInformationalVersion Then
						With lAssembly.GetName.Version
							If .Revision = 100 Then
								CachedVersionCaption = .Major.ToString & "." & .Minor.ToString & "." & .Build.ToString
							Else
								CachedVersionCaption = .Major.ToString & "." & .Minor.ToString & "." & .Build.ToString & " TP" & .Revision.ToString
							End If
						End With
					Else
						CachedVersionCaption = lInformationalVersion
					End If
				End If
				Return CachedVersionCaption
			End Get
		End Property

		Friend Shared ReadOnly Property VersionDocumentationCaption As String
			Get
				Dim lVersion As String = ""

				lVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
				With System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
					' Major and minor are joined with no separator, so version 5.12 gives "512"
					' and 51.2 also gives "512".
					lVersion = .Major.ToString & .Minor.ToString
				End With

				Return lVersion
			End Get
		End Property

		Friend Shared ReadOnly Property VersionNumber As Long
			Get
				With System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
					Return (.Major * 1000000000L) + (.Minor * 1000000L) + (.Build * 1000L) + (.Revision)
				End With
			End Get
		End Property

		Friend Shared Property InstanceConfiguration As QuabeTor.Server.Persistency.Entities.InstanceConfiguration
			Get
				Return m_InstanceConfiguration
			End Get
			Private Set(value As QuabeTor.Server.Persistency.Entities.InstanceConfiguration)
				m_InstanceConfiguration = value
			End Set
		End Property

		Friend Shared ReadOnly Property UserAgent As String
			Get
				' Every outgoing request that uses this header carries the same caption as
				' VersionCaption, for example "quabetor/5.2.1".
				Return String.Format("quabetor/{0}", VersionCaption)
			End Get
		End Property

		Friend Shared ReadOnly Property RootDirectoryPath As String
			Get
				Return m_RootDirectoryPath
			End Get
		End Property

		Friend Shared ReadOnly Property DataDirectoryPath As String
			Get
				' Paths are joined with a literal backslash, so a root that already ends in a
				' separator gives a doubled one.
				Return RootDirectoryPath & "\Data"
			End Get
		End Property

		Friend Shared ReadOnly Property DebugDirectoryPath As String
			Get
				Return RootDirectoryPath & "\Debug"
			End Get
		End Property

		Friend Shared ReadOnly Property RepositoryPath As String
			Get
				Return DataDirectoryPath & "\Repository.db"
			End Get
		End Property

		Friend Shared ReadOnly Property TemporaryDataDirectoryPath As String
			Get
				' Gives Temp\<Id>. Initialize empties Temp and then creates this folder, so only
				' the current process's folder survives a start.
				Return m_RootDirectoryPath + "\Temp\" + RuntimeContext.Id.ToString
			End Get
		End Property

		Friend Shared ReadOnly Property Repository As QuabeTor.Server.Persistency.Repository
			Get
				Return m_Repository
			End Get
		End Property

		Friend Shared Property PersistIfEqual As Boolean
			Get
				Return m_PersistIfEqual
			End Get
			Private Set(value As Boolean)
				m_PersistIfEqual = value
			End Set
		End Property

		Friend Shared Property Credentials As QuabeTor.Server.Persistency.Entities.Credentials
			Get
				Return m_Credentials
			End Get
			Private Set(value As QuabeTor.Server.Persistency.Entities.Credentials)
				m_Credentials = value
			End Set
		End Property

		Friend Shared ReadOnly Property BackupEngine As QuabeTor.Server.Backup.BackupEngine
			Get
				Return m_BackupEngine
			End Get
		End Property

		Friend Shared ReadOnly Property ExecutionEngine As QuabeTor.Server.Execution.ExecutionEngine
			Get
				Return m_ExecutionEngine
			End Get
		End Property

		Friend Shared Property PluginAssembly As System.Reflection.Assembly
			Get
				Return m_PluginAssembly
			End Get
			Private Set(value As System.Reflection.Assembly)
				m_PluginAssembly = value
			End Set
		End Property

		Friend Shared ReadOnly Property HasPluginAssembly As Boolean
			Get
				' Stays False when the plugin file is absent and also when loading it failed,
				' because Initialize swallows the load error.
				Return m_PluginAssembly IsNot Nothing
			End Get
		End Property

		Friend Shared Sub Initialize(pType As QuabeTor.Server.Runtime.RuntimeType, pRootDirectoryPath As String)
			Dim lLicenseData() As Byte = Nothing
			Dim lLicense As Aspose.Cells.License = Nothing
			Dim lSlidesLicense As Aspose.Slides.License = Nothing
			Dim lWordsLicense As Aspose.Words.License = Nothing
			Dim lPdfLicense As Aspose.Pdf.License = Nothing
			Dim lHtmlLicense As Aspose.Html.License = Nothing
			Dim lIsOnPremise As Boolean = True

			Try
				' The runtime type is recorded first, so StopRuntime and RestartRuntime behave
				' correctly even if a later step fails.
				Type = pType

				m_RootDirectoryPath = pRootDirectoryPath

				' Emptying the whole Temp folder removes folders left by earlier processes before
				' this process's own folder is created.
				IoSupporter.EmptyDirectory(RuntimeContext.RootDirectoryPath & "\Temp")
				Directory.CreateDirectory(TemporaryDataDirectoryPath)

				' The plugin is optional. Any exception while loading it is dropped and
				' PluginAssembly stays Nothing, so start-up continues without it.
				If File.Exists(RootDirectoryPath & "\Library\QuabeTor.Server.Plugin.dll") Then
					Try
						PluginAssembly = System.Reflection.Assembly.LoadFrom(RootDirectoryPath & "\Library\QuabeTor.Server.Plugin.dll")
					Catch ex As Exception
						PluginAssembly = Nothing
					End Try
				End If

				' The entity, action, service and style models are set up before any repository
				' access below.
				EntityModel.Initialize(False)
				ActionModel.Initialize()
				ServiceModel.Initialize()
				EffectiveStyleModel.Initialize()

				lLicenseData = My.Resources.BaseResources.License_AsposeTotal_lic
				' The document library's licence file is not part of this project (no key is made
				' for it); without it the libraries run unlicensed.
				If lLicenseData IsNot Nothing Then
					' Each of the five document libraries gets its own MemoryStream over the same
					' bytes. Reading a stream moves its position, so reusing one stream would hand
					' later libraries a stream already at its end.
					lLicense = New Aspose.Cells.License
					Using lMemoryStream As New System.IO.MemoryStream(lLicenseData)
						lLicense.SetLicense(lMemoryStream)

					End Using

					lSlidesLicense = New Aspose.Slides.License
					Using lMemoryStream As New System.IO.MemoryStream(lLicenseData)
						lSlidesLicense.SetLicense(lMemoryStream)
					End Using

					lWordsLicense = New Aspose.Words.License
					Using lMemoryStream As New System.IO.MemoryStream(lLicenseData)
						lWordsLicense.SetLicense(lMemoryStream)
					End Using

					lPdfLicense = New Aspose.Pdf.License
					Using lMemoryStream As New System.IO.MemoryStream(lLicenseData)
						lPdfLicense.SetLicense(lMemoryStream)
					End Using

					lHtmlLicense = New Aspose.Html.License
					Using lMemoryStream As New System.IO.MemoryStream(lLicenseData)
						lHtmlLicense.SetLicense(lMemoryStream)
					End Using
				End If

				' Licence keys for the Rebex library are registered once per process, before any
				' connection code runs.
				Rebex.Licensing.Keys.Add("<REBEX_LICENSE_KEY_1>")
				Rebex.Licensing.Keys.Add("<REBEX_LICENSE_KEY_2>")


				' A root folder without a repository gets a fresh one at the current version.
				QuabeTor.Server.Persistency.RepositoryInitializer.CreateIfMissing(RepositoryPath, VersionNumber)

				' This first open uses the default type set, and serves only the version check and
				' the upgrade.
				m_Repository = New QuabeTor.Server.Persistency.Repository(RepositoryPath)

				'Upgrade repository if necessary
				If Repository.GetVersionNumber <> VersionNumber Then
					QuabeTor.Server.Persistency.Upgrading.RepositoryUpgrader.Upgrade(QuabeTor.Server.Runtime.RuntimeContext.Repository)
				End If

				' Any mismatch left after the upgrade attempt stops start-up. The exception
				' reaches the outer Catch, which rethrows it.
				If Repository.GetVersionNumber <> VersionNumber Then
					Throw New System.Exception("The version of the repository is '" & Repository.GetVersionNumber.ToString & "' but the runtime version is '" & VersionNumber.ToString & "'; this combination is not supported.")
				End If

				'Re-open the repository with only a small subset of types to avoid metadata issues when opening with an old repository (do this AFTER the repository has been upgraded)
				m_Repository = New QuabeTor.Server.Persistency.Repository(RepositoryPath, GetType(QuabeTor.Server.Persistency.Entities.Calendar),
																		 GetType(QuabeTor.Server.Persistency.Entities.Language),
																		 GetType(QuabeTor.Server.Persistency.Entities.Connection),
																		 GetType(QuabeTor.Server.Persistency.Entities.GlobalVariable),
																		 GetType(QuabeTor.Server.Persistency.Entities.GlobalStyle),
																		 GetType(QuabeTor.Server.Persistency.Entities.IdentityProvider),
																		 GetType(QuabeTor.Server.Persistency.Entities.EMailServer),
																		 GetType(QuabeTor.Server.Persistency.Entities.UserDirectory),
																		 GetType(QuabeTor.Server.Persistency.Entities.UserContainer),
																		 GetType(QuabeTor.Server.Persistency.Entities.Workspace),
																		 GetType(QuabeTor.Server.Persistency.Entities.Datasource),
																		 GetType(QuabeTor.Server.Persistency.Entities.DatasourceCache),
																		 GetType(QuabeTor.Server.Persistency.Entities.Report),
																		GetType(QuabeTor.Server.Persistency.Entities.Task),
																		 GetType(QuabeTor.Server.Persistency.Entities.ValueTable),
																		 GetType(QuabeTor.Server.Persistency.Entities.GlobalPageSize),
																		 GetType(QuabeTor.Server.Persistency.Entities.Authorization),
																    GetType(QuabeTor.Server.Persistency.Entities.ServerConfiguration))

				' The singletons and root entities the start reads are created when missing.
				QuabeTor.Server.Persistency.RepositoryInitializer.EnsureRootEntities(m_Repository)

				'Execute changes (if any)
				If System.IO.File.Exists(RootDirectoryPath & "\execute.txt") Then
					' Each line is lowercased but not trimmed, so " makesaas" matches nothing.
					' Unknown lines are ignored without notice. Commands run in file order, and
					' the file is deleted only after every line has run. If a command throws,
					' Initialize fails with execute.txt still in place, so all its commands run
					' again on the next start.
					For Each lLine As String In System.IO.File.ReadAllLines(RootDirectoryPath & "\execute.txt")
						Select Case lLine.ToLower
							Case "makeonprem"
								' Switches the stored edition to OnPremise. The cached
								' InstanceConfiguration is read later, so it sees this change.
								With QuabeTor.Server.Persistency.Entities.InstanceConfiguration.Read
									.Edition = QuabeTor.Server.Data.Edition.OnPremise
									.Persist()
								End With
							Case "makesaas"
								'SERVER CONFIGURATION
								With QuabeTor.Server.Persistency.Entities.InstanceConfiguration.Read
									.Edition = QuabeTor.Server.Data.Edition.Saas
									.Persist()
								End With

								' Turns on both protocols, with HTTP on port 14999 and HTTPS on
								' port 443.
								With QuabeTor.Server.Persistency.Entities.ServerConfiguration.Read
									.EnableHttp = True
									.HttpPort = 14999
									.EnableHttps = True
									.HttpsPort = 443
									.Persist()
								End With

								' The two endpoints are added only when their UrlFolder is absent,
								' so running makesaas again does not duplicate them.
								With QuabeTor.Server.Runtime.RuntimeContext.Repository.QueryEntities(Of QuabeTor.Server.Persistency.Entities.ServerConfiguration)().FirstOrDefault

									If Not .ServiceEndpoints.Any(Function(c) c.UrlFolder = "Metrics") Then
										.ServiceEndpoints.Add(New QuabeTor.Server.Persistency.Entities.ServiceEndpoint With {.UrlFolder = "Metrics", .AuthenticationMethod = QuabeTor.Server.Http.HttpAuthenticationMethod.None, .ServiceTypeName = "MetricsService"})
									End If

									If Not .ServiceEndpoints.Any(Function(c) c.UrlFolder = "Heartbeat-do-not-delete") Then
										.ServiceEndpoints.Add(New QuabeTor.Server.Persistency.Entities.ServiceEndpoint With {.UrlFolder = "Heartbeat-do-not-delete", .AuthenticationMethod = QuabeTor.Server.Http.HttpAuthenticationMethod.None, .ServiceTypeName = "HeartbeatService"})
									End If


									.Persist()
								End With

							Case "resethttp"
								'SERVER CONFIGURATION
								With QuabeTor.Server.Persistency.Entities.ServerConfiguration.Read
									' HTTP is set back on at port 14999 and HTTPS is turned off.
									' HttpsPort keeps its previous value.
									.EnableHttp = True
									.EnableHttps = False
									.HttpPort = 14999
									.Persist()
								End With


							Case "ensureendpoint"

								With QuabeTor.Server.Persistency.Entities.ServerConfiguration.Read

									Dim lCustomMdSystemEndpoint As QuabeTor.Server.Persistency.Entities.ServiceEndpoint = Nothing

									' The search compares UrlFolder case-sensitively with
									' "custommdsystem". The configuration is persisted only when
									' the endpoint had to be added.
									For Each lServiceEndpoint As QuabeTor.Server.Persistency.Entities.ServiceEndpoint In .ServiceEndpoints
										If lServiceEndpoint.UrlFolder = "custommdsystem" Then
											lCustomMdSystemEndpoint = lServiceEndpoint
											Exit For
										End If
									Next

									If lCustomMdSystemEndpoint Is Nothing Then
										lCustomMdSystemEndpoint = New QuabeTor.Server.Persistency.Entities.ServiceEndpoint
										lCustomMdSystemEndpoint.UrlFolder = "custommdsystem"
										lCustomMdSystemEndpoint.AuthenticationMethod = HttpAuthenticationMethod.Custom
										lCustomMdSystemEndpoint.ServiceTypeName = "ManagementService"
										.ServiceEndpoints.Add(lCustomMdSystemEndpoint)

										.Persist()
									End If

								End With


							Case "adduser"
								'USER
								If QuabeTor.Server.Runtime.RuntimeContext.Repository.QueryEntities(Of QuabeTor.Server.Persistency.Entities.InstanceConfiguration)().FirstOrDefault.Edition <> Data.Edition.Saas Then

									' Nothing checks for an existing user of this name, so each
									' run of the command persists another such user. First throws
									' if no Language entity exists.
									Dim lUser As New QuabeTor.Server.Persistency.Entities.User

									lUser.Name = "___mdsystem"
									lUser.Language = QuabeTor.Server.Runtime.RuntimeContext.Repository.QueryEntities(Of QuabeTor.Server.Persistency.Entities.Language)().First
									lUser.HasCustomCredentials = True
									lUser.CustomUsername = "mdsystem"
									lUser.CustomPassword = QuabeTor.Server.Data.EncryptedString.FromPlainText("<MDSYSTEM_PASSWORD>")
									lUser.Type = QuabeTor.Server.Security.UserType.Administrator

									lUser.Persist()

								End If

							Case "disableexecutionplans"

								' Deactivates every execution plan on every task, subscription and
								' alert. Each Subscription and Alert is expected to have an
								' ExecutionPlan, since its IsActive is set without a check.
								For Each lTask As QuabeTor.Server.Persistency.Entities.Task In QuabeTor.Server.Runtime.RuntimeContext.Repository.QueryEntities(Of QuabeTor.Server.Persistency.Entities.Task)()

									For Each lExecutionPlan As ExecutionPlan In lTask.ExecutionPlans
										lExecutionPlan.IsActive = False
									Next
									lTask.Persist()
								Next

								For Each lSubscription As Subscription In RuntimeContext.Repository.QueryEntities(Of Subscription)()

									lSubscription.ExecutionPlan.IsActive = False
									lSubscription.Persist()

								Next

								For Each lAlert As Alert In RuntimeContext.Repository.QueryEntities(Of Alert)()

									lAlert.ExecutionPlan.IsActive = False
									lAlert.Persist()

								Next

							Case "fixrelations"

								RuntimeContext.PersistIfEqual = True
								Try

									' Every root entity of every root entity type is persisted
									' again while PersistIfEqual is True.
									For Each lEntityDefinition As QuabeTor.Server.Persistency.Model.EntityDefinition In QuabeTor.Server.Persistency.Model.EntityModel.EntityDefinitions

										If EntityModel.IsRootEntityType(lEntityDefinition.EntityType) Then

											For Each lEntity As RootEntity In Repository.QueryEntities(lEntityDefinition.EntityType)

												Repository.PersistEntity(lEntity)

											Next

										End If
									Next

								Finally
									RuntimeContext.PersistIfEqual = False
								End Try

							Case "updatelicense"

								Dim lNewActivationCodeFilePath As String = Path.Combine(RootDirectoryPath, "new-activation-code.txt")
								If File.Exists(lNewActivationCodeFilePath) Then

									Dim newActivationCode As String = File.ReadAllText(lNewActivationCodeFilePath)
									' The file is deleted before the code is stored. If Single
									' finds zero or several LicenseConfiguration entities, or the
									' persist fails, the code is not picked up from the file
									' again.
									File.Delete(lNewActivationCodeFilePath)
									Dim lLicenseConfiguration = RuntimeContext.Repository.QueryEntities(Of LicenseConfiguration)().Single
									lLicenseConfiguration.ActivationCode = newActivationCode
									RuntimeContext.Repository.PersistEntity(lLicenseConfiguration)

								End If

							Case "resetblanksaasadmin"
								Dim lConfig As QuabeTor.Server.Persistency.Entities.InstanceConfiguration = Nothing

								lConfig = RuntimeContext.Repository.QueryEntities(Of QuabeTor.Server.Persistency.Entities.InstanceConfiguration).FirstOrDefault

								' Acts only in the Saas edition. lConfig is Nothing if no
								' InstanceConfiguration exists, and reading Edition then throws.
								If lConfig.Edition = Data.Edition.Saas Then

									With lConfig


										If String.IsNullOrEmpty(.SaasAdminPassword.PlainText) Then

											Using lRngCryptoProvider As New System.Security.Cryptography.RNGCryptoServiceProvider

												' 32 random bytes encode as a 44-character Base64
												' password. The password is written to a text file
												' in the application's base directory, not under
												' RootDirectoryPath.
												Dim lBuffer = New Byte(31) {}
												lRngCryptoProvider.GetBytes(lBuffer)

												.SaasAdminPassword = QuabeTor.Server.Data.EncryptedString.FromPlainText(Convert.ToBase64String(lBuffer))

												File.WriteAllText(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "saasadminpwd - DELETE.txt"), .SaasAdminPassword.PlainText)
											End Using
										End If

									End With

									' Persisted whenever the edition is Saas, even if the password
									' was already set and nothing changed.
									RuntimeContext.Repository.PersistEntity(lConfig)
								End If
							Case "fixopenidblanks"

								For Each lOpenIdProvider In RuntimeContext.Repository.QueryEntities(Of OpenIdConnectIdentityProvider)()
									' Only the space character is removed, so "My Provider"
									' becomes "MyProvider". Tabs and other whitespace stay.
									lOpenIdProvider.Name = lOpenIdProvider.Name.Replace(" ", String.Empty)
									lOpenIdProvider.Persist()
								Next

							Case "importsectionaccessdata"
								Dim lLogWriter As New QuabeTor.Server.Logging.RawLogWriter("importsectionaccessdata")
								lLogWriter.WriteInformation("Running importsectionaccessdata")
								Try
									' sectionaccess.txt is expected to hold a JSON array of
									' objects with DatasourceId, JwtPrivateKey, UserId and
									' UserDirectory. Entries that are not objects are skipped by
									' OfType. Missing string fields become empty strings.
									Dim lData = JsonArray.FromJsonString(File.ReadAllText(RootDirectoryPath & "\sectionaccess.txt"))
									Dim entity As QlikSenseServerAppDatasource = Nothing
									For Each lJsonObject In lData.OfType(Of JsonObject)()
										Dim lId = lJsonObject.GetGuid("DatasourceId")
										' Errors are caught per entry and for the whole file and
										' are only logged. This command therefore never stops
										' start-up, and execute.txt is still deleted afterwards.
										Try
											entity = RuntimeContext.Repository.QueryEntity(Of QlikSenseServerAppDatasource)(lId)
											If entity Is Nothing Then
												lLogWriter.WriteInformation($"No QlikSenseServerAppDatasource found with guid '{lId}'")
												Continue For
											End If
											lLogWriter.WriteInformation($"Updating QlikSenseServerAppDatasource with guid '{lId}'")
											entity.JwtPrivateKeyPem = lJsonObject.GetString("JwtPrivateKey", "")
											entity.AuthenticationType = QlikSenseServerAppDatasource.QlikSenseServerAppDatasourceAuthenticationType.Impersonation
											entity.DefaultUserId = lJsonObject.GetString("UserId", "")
											entity.DefaultUserDirectory = lJsonObject.GetString("UserDirectory", "")
											Dim result = RuntimeContext.Repository.PersistEntity(entity)
											If Not result.Success Then
												lLogWriter.WriteInformation($"Failed to persist QlikSenseServerAppDatasource with guid '{lId}' ({entity.DefaultUserId},{entity.DefaultUserDirectory},{entity.JwtPrivateKeyPem.Length}")
												Continue For
											End If
											' The log records only the key's length, never its
											' content.
											lLogWriter.WriteInformation($"Persisted QlikSenseServerAppDatasource with guid '{lId}' ({entity.DefaultUserId},{entity.DefaultUserDirectory},{entity.JwtPrivateKeyPem.Length}")
										Catch ex As Exception
											lLogWriter.WriteInformation($"Error updating QlikSenseServerAppDatasource with guid '{lId}' - {ex}")
										End Try
									Next
								Catch ex As Exception
									lLogWriter.WriteInformation($"Error in importsectionaccessdata - {ex}")
								End Try
								lLogWriter.WriteInformation("Finished running importsectionaccessdata")
						End Select
					Next

					'Remove execute.txt
					File.Delete(RootDirectoryPath & "\execute.txt")

				End If

				'Store the credentials used for authentication
				Credentials = QuabeTor.Server.Persistency.Entities.ServerConfiguration.Read.Credentials

				' These values are read after the execute.txt commands, so they reflect any
				' changes those commands made. InstanceConfiguration is cached once here, and
				' StartServices later reads its Edition from this cache.
				EnableDebugMode = QuabeTor.Server.Persistency.Entities.ServerConfiguration.Read.EnableDebugMode
				InstanceConfiguration = QuabeTor.Server.Persistency.Entities.InstanceConfiguration.Read

				QlikViewEnvironment.Initialize()
				DatasourceObjectTypeModel.Initialize()
				QsModel.Initialize()

				'Setup logging for DotNetBrowser

				With DotNetBrowser.Logging.LoggerProvider.Instance

					' With debug mode on, the browser writes a verbose log into this process's
					' temporary folder. The next Initialize empties that folder. Otherwise browser
					' logging is turned off completely.
					If IsDebugModeEnabled And Not QuabeTor.Server.FeatureFlags.FeatureFlagService.Instance.DoNotEnabledDotNetBrowserDebugLogging Then

						.FileLoggingEnabled = True
						.OutputFile = TemporaryDataDirectoryPath & "\dotnetbrowser_log.txt"
						.Level = System.Diagnostics.SourceLevels.Verbose

					Else

						.Level = System.Diagnostics.SourceLevels.Off
						.FileLoggingEnabled = False

					End If

				End With


				' Authorizations are built once the repository is ready. Later rebuilds come
				' through NotifyRepositoryOperationsCompleted.
				SecuritySupporter.Authorizations.Rebuild()

				With QuabeTor.Server.Persistency.Entities.InstanceConfiguration.Read
					' Any edition other than OnPremise or Saas stops start-up here, before network
					' defaults are set.
					Select Case .Edition
						Case Data.Edition.OnPremise
							lIsOnPremise = True
						Case Data.Edition.Saas
							lIsOnPremise = False
						Case Else
							Throw New Exception($"Unsupported Edition '{ .Edition}'")
					End Select
				End With

				If lIsOnPremise Then
					' On-premise installs replace the process-wide validation callback with one
					' that accepts a server certificate only when there are no policy errors. Saas
					' leaves the callback as it was.
					System.Net.ServicePointManager.ServerCertificateValidationCallback = Function(sender, cert, chain, sslPolicyErrors) sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
				End If

				' Outgoing connections made through ServicePointManager use TLS 1.3 or 1.2 in both
				' editions.
				System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls13 Or System.Net.SecurityProtocolType.Tls12

				With QuabeTor.Server.Persistency.Entities.InstanceConfiguration.Read
					Select Case .Edition
						Case Data.Edition.OnPremise
						Case Data.Edition.Saas
							' Only the Saas edition installs a metrics tracking provider, and it
							' is built with the repository path.
							Metrics.Monitoring.SetTrackingProvider(New PrometheusMetricsTrackingProvider(Runtime.RuntimeContext.RepositoryPath))
						Case Else
							Throw New Exception($"Unsupported Edition '{ .Edition}'")
					End Select
				End With


			Catch ex As Exception

				' A type-load failure lists its causes only in LoaderExceptions, so each non-empty
				' cause is logged. The bare Throw then rethrows the original exception with its
				' stack trace intact.
				If TypeOf ex Is System.Reflection.ReflectionTypeLoadException Then

					Dim ex1 As System.Reflection.ReflectionTypeLoadException = ex
					For Each ex2 As Exception In ex1.LoaderExceptions
						If ex2 IsNot Nothing Then
							RuntimeContext.LogWriter.WriteException(ex2, "")
						End If
					Next

				End If

				Throw

			End Try

		End Sub

		''' <summary>
		''' The check and the add happen under one lock, so concurrent callers asking for the same
		''' code get the same dictionary instance.
		''' </summary>
		Friend Shared Function GetLanguageDictionary(pCode As String) As QuabeTor.Server.Localization.LanguageDictionary
			Dim lEntry As QuabeTor.Server.Localization.LanguageDictionary = Nothing

			With CachedLanguageDictionariesByCode
				Using .CreateLock
					If Not .ContainsKey(pCode) Then
						.Add(pCode, New QuabeTor.Server.Localization.LanguageDictionary(pCode, False))
					End If

					lEntry = .Item(pCode)
				End Using
			End With

			Return lEntry
		End Function

		Friend Shared Function GetLanguageDictionary(pLanguage As QuabeTor.Server.Persistency.Entities.Language) As QuabeTor.Server.Localization.LanguageDictionary
			' A Nothing language throws here, when its Code is read.
			Return GetLanguageDictionary(pLanguage.Code)
		End Function

		''' <summary>
		''' Assemblies are searched in the order the AppDomain returns them, and the first match
		''' wins. Assemblies that are not yet loaded are never searched. An unknown name throws
		''' instead of returning Nothing.
		''' </summary>
		Friend Shared Function GetTypeByFullName(pFullName As System.String) As System.Type
			Dim lType As System.Type = Nothing

			For Each lAssembly In System.AppDomain.CurrentDomain.GetAssemblies
				lType = lAssembly.GetType(pFullName, False)
				If lType IsNot Nothing Then
					Return lType
				End If
			Next

			' Reaching this point means no assembly had the type, because a match returns from
			' inside the loop.
			If lType Is Nothing Then
				Throw New System.Exception("A type with the name '" & pFullName & "' is not known.")
			Else
				Return lType
			End If

		End Function

		''' <summary>
		''' Initialize must finish before the engines and the HTTP server start. If it throws, none
		''' of them start.
		''' </summary>
		Friend Shared Sub StartRuntime(pType As QuabeTor.Server.Runtime.RuntimeType, pRootDirectoryPath As String)
			Initialize(pType, pRootDirectoryPath)
			RuntimeContext.BackupEngine.StartEngine()
			RuntimeContext.ExecutionEngine.StartEngine()
			StartServices()
		End Sub

		Friend Shared Function StartRuntimeAsync(pType As QuabeTor.Server.Runtime.RuntimeType, pRootDirectoryPath As String) As System.Threading.Thread
			Dim lThread As System.Threading.Thread = Nothing

			' A new Thread is a foreground thread by default, so the process stays alive while
			' start-up runs. An exception from Initialize is not caught on this thread.
			lThread = New System.Threading.Thread(Sub() RuntimeContext.StartRuntime(pType, pRootDirectoryPath))
			lThread.Name = "RuntimeContext.StartRuntime"
			lThread.Start()
			Metrics.Monitoring.Instance.IncrementThreadStart(lThread.Name)

			Return lThread
		End Function

		Friend Shared Sub StopRuntime(Optional pProcessInfo As System.Diagnostics.ProcessStartInfo = Nothing)
			' The engines stop before the HTTP server. If a process is given, it is launched
			' before a Service or Application process exits with code 0. A HostApplication process
			' returns to the caller instead of exiting.
			RuntimeContext.BackupEngine.StopEngine()
			RuntimeContext.ExecutionEngine.StopEngine()
			StopServices()
			If pProcessInfo IsNot Nothing Then
				Start(pProcessInfo)
			End If
			Select Case RuntimeContext.Type
				Case QuabeTor.Server.Runtime.RuntimeType.Service, QuabeTor.Server.Runtime.RuntimeType.Application
					System.Environment.Exit(0)
			End Select
		End Sub

		Friend Shared Sub RestartRuntime(pReason As String)
			Dim lProcessInfo As System.Diagnostics.ProcessStartInfo = Nothing

			LogWriter.WriteInformation(String.Format("RestartRuntime requested, Type={0}, Reason={1}", RuntimeContext.Type, pReason))

			' A Service hands restarting to Tools\Restarter.exe. An Application relaunches its
			' entry assembly with its original arguments, each escaped and quoted. A
			' HostApplication writes restart.command and starts no process.
			Select Case RuntimeContext.Type
				Case RuntimeType.Service
					lProcessInfo = New System.Diagnostics.ProcessStartInfo(RootDirectoryPath & "\Tools\Restarter.exe")
				Case RuntimeType.Application
					lProcessInfo = New System.Diagnostics.ProcessStartInfo(System.Reflection.Assembly.GetEntryAssembly.Location, String.Join(" ", System.Environment.GetCommandLineArgs.Skip(1).Select(Function(a) """" & Platform.Windows.WindowsSupporter.GetEscapedBatchFileParameter(a) & """")))
				Case RuntimeType.HostApplication
					File.WriteAllText(RootDirectoryPath & "\restart.command", "Restart")
			End Select

			StopRuntime(lProcessInfo)

		End Sub

		''' <summary>
		''' Built-in endpoints are registered first, then the custom endpoints from the server
		''' configuration. lServiceByTypeName keeps one service instance per type name, so endpoints
		''' that share a ServiceTypeName share one service object. A custom endpoint named
		''' "DesignerService" reuses the built-in instance.
		''' </summary>
		Private Shared Sub StartServices()
			Dim lServiceByTypeName As New System.Collections.Generic.Dictionary(Of System.String, QuabeTor.Server.Services.Service)
			Dim lInstanceConfiguration As QuabeTor.Server.Persistency.Entities.ServerConfiguration = Nothing
			Dim lServiceEndpointConfigurations As List(Of HttpServiceEndpointConfiguration) = New List(Of HttpServiceEndpointConfiguration)

			'Read the server configuration
			lInstanceConfiguration = QuabeTor.Server.Persistency.Entities.ServerConfiguration.Read

			'Add built-in service endpoints
			lServiceByTypeName.Add("DesignerService", ServiceModel.CreateService(GetType(DesignerService)))
			' Built-in endpoints follow the server-wide HTTP and HTTPS switches. Designer uses
			' Windows authentication, TextOutput none, and Deployment the access key that an
			' anonymous request carries.
			If lInstanceConfiguration.EnableHttp Then lServiceEndpointConfigurations.Add(New HttpServiceEndpointConfiguration(WebProtocol.Http, lInstanceConfiguration.HttpPort, "Designer", lServiceByTypeName("DesignerService"), HttpAuthenticationMethod.Windows, Nothing, Nothing))
			If lInstanceConfiguration.EnableHttps Then lServiceEndpointConfigurations.Add(New HttpServiceEndpointConfiguration(WebProtocol.Https, lInstanceConfiguration.HttpsPort, "Designer", lServiceByTypeName("DesignerService"), HttpAuthenticationMethod.Windows, Nothing, Nothing))

			lServiceByTypeName.Add("TextOutputService", ServiceModel.CreateService(GetType(TextOutputService)))
			If lInstanceConfiguration.EnableHttp Then lServiceEndpointConfigurations.Add(New HttpServiceEndpointConfiguration(WebProtocol.Http, lInstanceConfiguration.HttpPort, "TextOutput", lServiceByTypeName("TextOutputService"), HttpAuthenticationMethod.None, Nothing, Nothing))
			If lInstanceConfiguration.EnableHttps Then lServiceEndpointConfigurations.Add(New HttpServiceEndpointConfiguration(WebProtocol.Https, lInstanceConfiguration.HttpsPort, "TextOutput", lServiceByTypeName("TextOutputService"), HttpAuthenticationMethod.None, Nothing, Nothing))

			lServiceByTypeName.Add("DeploymentService", ServiceModel.CreateService(GetType(DeploymentService)))
			If lInstanceConfiguration.EnableHttp Then lServiceEndpointConfigurations.Add(New HttpServiceEndpointConfiguration(WebProtocol.Http, lInstanceConfiguration.HttpPort, "Deployment", lServiceByTypeName("DeploymentService"), HttpAuthenticationMethod.AccessKey, Nothing, Nothing))
			If lInstanceConfiguration.EnableHttps Then lServiceEndpointConfigurations.Add(New HttpServiceEndpointConfiguration(WebProtocol.Https, lInstanceConfiguration.HttpsPort, "Deployment", lServiceByTypeName("DeploymentService"), HttpAuthenticationMethod.AccessKey, Nothing, Nothing))

			' The edition comes from the cached InstanceConfiguration property, not from the local
			' lInstanceConfiguration, which holds the server configuration.
			If InstanceConfiguration.Edition = QuabeTor.Server.Data.Edition.Saas Then

				lServiceByTypeName.Add("ManagementService", ServiceModel.CreateService(GetType(ManagementService)))
				If lInstanceConfiguration.EnableHttp Then lServiceEndpointConfigurations.Add(New HttpServiceEndpointConfiguration(WebProtocol.Http, lInstanceConfiguration.HttpPort, "SaasAdmin", lServiceByTypeName("ManagementService"), HttpAuthenticationMethod.CustomSaasEditionAdmin, Nothing, Nothing))
				If lInstanceConfiguration.EnableHttps Then lServiceEndpointConfigurations.Add(New HttpServiceEndpointConfiguration(WebProtocol.Https, lInstanceConfiguration.HttpsPort, "SaasAdmin", lServiceByTypeName("ManagementService"), HttpAuthenticationMethod.CustomSaasEditionAdmin, Nothing, Nothing))


			End If

			'Add custom service endpoints
			For Each lServiceEndpoint As QuabeTor.Server.Persistency.Entities.ServiceEndpoint In lInstanceConfiguration.ServiceEndpoints

				' Creating the service by name throws for a type name the service model does not
				' know, and that stops StartServices.
				If Not lServiceByTypeName.ContainsKey(lServiceEndpoint.ServiceTypeName) Then
					lServiceByTypeName.Add(lServiceEndpoint.ServiceTypeName, Services.ServiceModel.CreateService(lServiceEndpoint.ServiceTypeName))
				End If

				' HTTP is added only when the endpoint supports it. HTTPS below is added for every
				' custom endpoint whenever HTTPS is enabled.
				If lInstanceConfiguration.EnableHttp AndAlso lServiceEndpoint.SupportsHttp Then
					lServiceEndpointConfigurations.Add(New HttpServiceEndpointConfiguration(WebProtocol.Http, lInstanceConfiguration.HttpPort, lServiceEndpoint.UrlFolder, lServiceByTypeName(lServiceEndpoint.ServiceTypeName), lServiceEndpoint.AuthenticationMethod, lServiceEndpoint.AuthenticationUserDirectory, lServiceEndpoint.AuthenticationIdentityProvider))
				End If

				If lInstanceConfiguration.EnableHttps Then
					lServiceEndpointConfigurations.Add(New HttpServiceEndpointConfiguration(WebProtocol.Https, lInstanceConfiguration.HttpsPort, lServiceEndpoint.UrlFolder, lServiceByTypeName(lServiceEndpoint.ServiceTypeName), lServiceEndpoint.AuthenticationMethod, lServiceEndpoint.AuthenticationUserDirectory, lServiceEndpoint.AuthenticationIdentityProvider))
				End If

			Next

			'Add all service endpoints
			Using ServiceEndpointConfigurations.CreateLock
				' The shared list is cleared and refilled under this lock, so GetService never
				' sees it empty or partly filled while services restart.
				ServiceEndpointConfigurations.Clear()
				For Each lServiceEndpointConfiguration As HttpServiceEndpointConfiguration In lServiceEndpointConfigurations
					ServiceEndpointConfigurations.Add(lServiceEndpointConfiguration)
				Next
			End Using

			'Start the server
			HttpServer.StartServer(New HttpServerConfiguration(lServiceEndpointConfigurations.ToArray))
		End Sub

		Private Shared Sub StopServices()
			HttpServer.StopServer()
		End Sub

		''' <summary>
		''' Stops the HTTP server and rebuilds every endpoint from the stored server configuration,
		''' so endpoint changes take effect. The engines keep running.
		''' </summary>
		Friend Shared Sub RestartServices()
			StopServices()
			StartServices()
		End Sub


		''' <summary>
		''' Returns the service of the first endpoint whose service is T or derives from it. A
		''' service exposed on several endpoints is the same instance each time. Returns Nothing
		''' before StartServices has run or when no endpoint matches.
		''' </summary>
		Friend Shared Function GetService(Of T As QuabeTor.Server.Services.Service)() As T
			Using ServiceEndpointConfigurations.CreateLock
				For Each lServiceEndpointConfiguration As QuabeTor.Server.Http.HttpServiceEndpointConfiguration In ServiceEndpointConfigurations
					If TypeOf lServiceEndpointConfiguration.Service Is T Then
						Return lServiceEndpointConfiguration.Service
					End If
				Next
			End Using

			Return Nothing
		End Function

		Friend Shared Function GetCultures() As System.Collections.Generic.IEnumerable(Of System.Globalization.CultureInfo)
			Dim lCultures As List(Of System.Globalization.CultureInfo) = New List(Of System.Globalization.CultureInfo)

			For Each lCulture As System.Globalization.CultureInfo In System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.AllCultures)
				' Cultures whose LCID is 4096 are left out. The rest are returned sorted by
				' DisplayName as a deferred query over the built list.
				If lCulture.LCID <> 4096 Then
					lCultures.Add(lCulture)
				End If
			Next

			Return From qCulture In lCultures Order By qCulture.DisplayName
		End Function

		Friend Shared Function GetCurrentCulture() As System.Globalization.CultureInfo
			Return System.Globalization.CultureInfo.CurrentCulture
		End Function

		Friend Shared Function GetTimezones() As System.Collections.Generic.IEnumerable(Of System.TimeZoneInfo)
			Dim lTimezones As List(Of System.TimeZoneInfo) = New List(Of System.TimeZoneInfo)

			' Time zones are returned in the order the system supplies them, with no sorting.
			For Each lTimeZone As System.TimeZoneInfo In System.TimeZoneInfo.GetSystemTimeZones
				lTimezones.Add(lTimeZone)
			Next

			Return lTimezones
		End Function

		Friend Shared Function GetLocalTimezone() As System.TimeZoneInfo
			Return System.TimeZoneInfo.Local
		End Function


		Friend Shared Function GetFontNames() As System.Collections.Generic.IEnumerable(Of String)
			Dim lFontNames As New List(Of String)
			' The names are copied into a list, sorted by family name, before the font collection
			' is disposed.
			Using lFontCollection As New System.Drawing.Text.InstalledFontCollection

				For Each lFontFamily As System.Drawing.FontFamily In From qFontFamily In lFontCollection.Families Order By qFontFamily.Name
					lFontNames.Add(lFontFamily.Name) ' Font Family containing the Name
				Next
			End Using

			Return lFontNames
		End Function

		Friend Shared Function GetResource(Of T)(pName As System.String) As T
			' The escaped name is anchored at both ends, so only an exact key match counts.
			' Returns the first match across the resource classes, or the default of T if there is
			' none.
			Return GetResources(Of T)("^" & RegularExpressionSupporter.Escape(pName) & "$").FirstOrDefault()
		End Function

		Friend Shared Function GetResources(Of T)(pPattern As System.String) As System.Collections.Generic.IEnumerable(Of T)
			Return GetResources(Of T)(pPattern, System.Reflection.Assembly.GetExecutingAssembly.GetTypes)
		End Function

		Friend Shared Function GetResources(Of T)(pPattern As System.String, pTypes As System.Collections.Generic.IEnumerable(Of System.Type)) As System.Collections.Generic.IEnumerable(Of T)
			Dim lList As List(Of T) = New List(Of T)

			For Each lType As Type In pTypes
				' Any type whose name ends with "Resources" is treated as a resource class. It
				' must have a non-public static ResourceManager property, or GetProperty returns
				' Nothing and the call throws. Entries come from the invariant-culture resource
				' set.
				If lType.Name.EndsWith("Resources") Then
					For Each lEntry As DictionaryEntry In DirectCast(lType.GetProperty("ResourceManager", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), System.Resources.ResourceManager).GetResourceSet(System.Globalization.CultureInfo.InvariantCulture, True, True)
						If RegularExpressionSupporter.Matches(pPattern, lEntry.Key) Then
							' Each value is converted to T as it is added. A matching entry of
							' another type throws an InvalidCastException.
							lList.Add(lEntry.Value)
						End If
					Next
				End If
			Next

			Return lList
		End Function

		Friend Shared Function GetTypesIgnoringTypeLoadExceptions() As System.Collections.Generic.IEnumerable(Of Type)
			Dim lTypes As IEnumerable(Of Type)

			Try
				lTypes = System.Reflection.Assembly.GetExecutingAssembly.GetTypes()
			Catch ex As ReflectionTypeLoadException
				' If some types fail to load, the ones that did load are returned and the failed
				' entries, which are Nothing, are dropped.
				lTypes = ex.Types.Where(Function(t) t IsNot Nothing)
			End Try

			Return lTypes
		End Function

		Friend Shared Function GetLicense() As License
			Return QuabeTor.Server.Persistency.Entities.LicenseConfiguration.GetLicense
		End Function

		Friend Shared Sub DisableSslConfiguration(pPort As Short, pThumbprint As String)

			Dim lProcess As System.Diagnostics.ProcessStartInfo = Nothing

			' Anything that is not a hex digit is stripped from the thumbprint, so "ab cd:12"
			' becomes "abcd12". Nothing becomes an empty string.
			pThumbprint = System.Text.RegularExpressions.Regex.Replace(If(pThumbprint, String.Empty), "[^0-9A-Fa-f]", String.Empty)

			' Windows 8 or Server 2012 and later use netsh, which deletes the binding for port
			' pPort on all addresses. Older systems use httpcfg, which also needs the thumbprint.
			' The call waits for the tool to exit but does not check its exit code.
			If WindowsSupporter.GetVersion >= WindowsVersion.Windows8OrServer2012 Then

				lProcess = New System.Diagnostics.ProcessStartInfo()
				lProcess.FileName = "netsh"
				lProcess.Arguments = "http delete sslcert ipport=0.0.0.0:" & pPort.ToString()
				lProcess.CreateNoWindow = True
				lProcess.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
				System.Diagnostics.Process.Start(lProcess).WaitForExit()

			Else

				lProcess = New System.Diagnostics.ProcessStartInfo()
				lProcess.FileName = "httpcfg"
				lProcess.Arguments = "delete ssl -i 0.0.0.0:" & pPort.ToString() + " -h """ + pThumbprint + """"
				lProcess.CreateNoWindow = True
				lProcess.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
				System.Diagnostics.Process.Start(lProcess).WaitForExit()

			End If

		End Sub

		Friend Shared Sub EnableSslConfiguration(pPort As Short, pThumbprint As String)

			Dim lProcess As System.Diagnostics.ProcessStartInfo = Nothing

			pThumbprint = System.Text.RegularExpressions.Regex.Replace(If(pThumbprint, String.Empty), "[^0-9A-Fa-f]", String.Empty)

			' The netsh path binds the certificate on all addresses of the port, with a new random
			' application id on each call. Older systems call httpcfg instead. As with disabling,
			' the exit code is not checked.
			If WindowsSupporter.GetVersion >= WindowsVersion.Windows8OrServer2012 Then

				lProcess = New System.Diagnostics.ProcessStartInfo()
				lProcess.FileName = "netsh"
				lProcess.Arguments = "http add sslcert ipport=0.0.0.0:" & pPort.ToString() & " certhash=" & pThumbprint & " appid={" & System.Guid.NewGuid.ToString.ToUpper & "}"
				lProcess.CreateNoWindow = True
				lProcess.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
				System.Diagnostics.Process.Start(lProcess).WaitForExit()

			Else

				lProcess = New System.Diagnostics.ProcessStartInfo()
				lProcess.FileName = "httpcfg"
				lProcess.Arguments = "set ssl -i 0.0.0.0:" & pPort.ToString & " -h " & pThumbprint
				lProcess.CreateNoWindow = True
				lProcess.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
				System.Diagnostics.Process.Start(lProcess).WaitForExit()

			End If

		End Sub

		Friend Shared Sub NotifyRepositoryOperationsCompleted(pAffectedEntityTypes As System.Collections.Generic.IEnumerable(Of System.Type))

			For Each lEntityType As System.Type In pAffectedEntityTypes
				' A single rebuild covers the whole batch. Exit For stops at the first affected
				' type that is, or derives from, one of the seven security-relevant entity types.
				If GetType(QuabeTor.Server.Persistency.Entities.User).IsAssignableFrom(lEntityType) OrElse GetType(QuabeTor.Server.Persistency.Entities.UserGroup).IsAssignableFrom(lEntityType) OrElse GetType(QuabeTor.Server.Persistency.Entities.Workspace).IsAssignableFrom(lEntityType) OrElse GetType(QuabeTor.Server.Persistency.Entities.Datasource).IsAssignableFrom(lEntityType) OrElse GetType(QuabeTor.Server.Persistency.Entities.Report).IsAssignableFrom(lEntityType) OrElse GetType(QuabeTor.Server.Persistency.Entities.Task).IsAssignableFrom(lEntityType) OrElse GetType(QuabeTor.Server.Persistency.Entities.Authorization).IsAssignableFrom(lEntityType) Then
					SecuritySupporter.Authorizations.Rebuild()
					Exit For
				End If
			Next

		End Sub


	End Class

End Namespace
