' Defines the persisted server-wide settings entity and a Qlik Sense app datasource that reads
' those settings when it connects. ServerConfiguration holds the web server ports, the HTTPS
' certificate, the session timeout, the service account credentials, the report expiry defaults
' and the service endpoints, and it checks them during validation. Its shared Read method loads
' the stored instance. QlikSenseServerAppDatasource uses Read for its service-account mode, so
' that mode needs a stored configuration with credentials. The expiry helpers and the endpoint
' hash are computed from the instance's current property values.
Imports System.DirectoryServices.ActiveDirectory
Imports System.Globalization
Imports System.Text
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Playback
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Connectors
Imports QuabeTor.Server.Connectors.Office365
Imports QuabeTor.Server.Connectors.Sharepoint
Imports QuabeTor.Server.Connectors.Amazon
Imports QuabeTor.Server.Connectors.Oracle
Imports QuabeTor.Server.Connectors.Google
Imports QuabeTor.Server.Connectors.QlikSense
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Web

Namespace Persistency.Entities

	''' <summary>
	''' Represents the username and password to customize the web server and restrict access to it.
	''' </summary>
	Friend Class ServerConfiguration
		Inherits SingletonEntity

#Region "Properties"
		''' <summary>
		''' Gets or sets the web server configuration using HTTP
		''' </summary>
		<EntityProperty()>
		Friend Property EnableHttp As Boolean = False

		''' <summary>
		''' Gets or sets the HTTP port.
		''' </summary>
		<EntityProperty()>
		Friend Property HttpPort As Short = 14999

		''' <summary>
		''' Turning this on makes HttpsCertificateThumbprint mandatory during validation.
		''' </summary>
		<EntityProperty()>
		Friend Property EnableHttps As Boolean = False

		''' <summary>
		''' Gets or sets the HTTPS port.
		''' </summary>
		''' <value>The HTTPS port.</value>
		<EntityProperty()>
		Friend Property HttpsPort As Short = 14998

		''' <summary>
		''' Must be non-empty whenever EnableHttps is true, otherwise validation reports it as
		''' empty.
		''' </summary>
		<EntityProperty()>
		Friend Property HttpsCertificateThumbprint As String = String.Empty

		''' <summary>
		''' Gets or sets the default url folder.
		''' </summary>
		''' <value>The default url folder.</value>
		<EntityProperty()>
		Friend Property DefaultUrlFolder As String = String.Empty

		<EntityProperty()>
		Friend Property EnableDebugMode As Boolean = False

		''' <summary>
		''' Gets or sets the session timeout.
		''' </summary>
		''' <value>The session timeout.</value>
		<EntityProperty()>
		Friend Property SessionTimeout As TimeSpan = TimeSpan.FromMinutes(30)

		''' <summary>
		''' Gets or sets the default culture
		''' </summary>
		<EntityProperty()>
		Friend Property DefaultCulture As CultureInfo = System.Globalization.CultureInfo.CurrentCulture

		<EntityProperty()>
		Friend Property DefaultEMailServer As EMailServer = Nothing

		''' <summary>
		''' Represents the full-qualified domain name.
		''' </summary>
		<EntityProperty()>
		Friend Property FullyQualifiedDomainName As String = String.Empty

		''' <summary>
		''' Represents the credentials.
		''' </summary>
		<EntityProperty()>
		Friend Property Credentials As Credentials = Nothing

		<EntityProperty()>
		Friend Property RepositoryCleanUpHour As Integer = 0

		<EntityProperty()>
		Friend Property NumberOfExecutors As Short = 1

		''' <summary>
		''' When false, GetEffectiveReportDocumentExpirationDateTimeUtc ignores
		''' DefaultMaximumLibraryReportDocumentAge and returns the maximum date instead.
		''' </summary>
		<EntityProperty()>
		Friend Property ActivateDefaultTimeBasedLibraryReportDocumentExpiration As Boolean = True

		''' <summary>
		''' Added to a document's creation time to get its expiry, so the 365-day default makes a
		''' document expire one year after it is created.
		''' </summary>
		<EntityProperty()>
		Friend Property DefaultMaximumLibraryReportDocumentAge As TimeSpan = TimeSpan.FromDays(365)

		''' <summary>
		''' Represents the preconfigured service endpoints that can be enabled when the services les live.
		''' </summary>
		<ChildEntityList()>
		Friend ReadOnly Property ServiceEndpoints As New EntityList(Of ServiceEndpoint)

		''' <summary>
		''' The default of 600 seconds equals ten minutes.
		''' </summary>
		<EntityProperty()>
		Friend Property QlikSenseConnectionTimeOut As TimeSpan = TimeSpan.FromSeconds(600)
#End Region

#Region "Helpers"
		''' <summary>
		''' Calls the base checks first, then runs every check below without stopping early, so one
		''' call can collect several messages.
		''' </summary>
		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)

			If FullyQualifiedDomainName = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("FullyQualifiedDomainName"))

			' Ports only clash when both listeners are enabled, so HTTP and HTTPS both on 443 is
			' rejected, but the same port with HTTP disabled passes.
			If EnableHttp AndAlso EnableHttps AndAlso HttpPort = HttpsPort Then pResult.AddValidationMessage(CreateHttpPortAndHttpsPortCannotBeEqualValidationMessage())

			If EnableHttps AndAlso HttpsCertificateThumbprint = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("HttpsCertificateThumbprint"))

			Dim vServiceEndpointManagementServiceCount = 0

			For Each vServiceEndpoint In ServiceEndpoints
				If vServiceEndpoint.ServiceTypeName = "ManagementService" Then
					vServiceEndpointManagementServiceCount += 1
				End If
			Next

			For Each vServiceEndpoint In Me.ServiceEndpoints
				If vServiceEndpoint.ServiceTypeName = "ManagementService" Then
					vServiceEndpointManagementServiceCount += 1
				End If
			Next

			' Only a zero count matters here, so the configuration passes as long as at least one
			' endpoint has the ServiceTypeName "ManagementService".
			If vServiceEndpointManagementServiceCount = 0 Then pResult.AddValidationMessage(CreateManagementServiceEndpointMissingValidationMessage())

			Dim vUrlFoldersList As New List(Of String)

			' Folders are compared in lower case, so "Reports" and "reports" collide. The loop
			' stops at the first duplicate, so at most one uniqueness message is added.
			For Each pServiceEndpoint In ServiceEndpoints
				If vUrlFoldersList.Contains(pServiceEndpoint.UrlFolder.ToLower) Then
					pResult.AddValidationMessage(CreateServiceEndpointUrlFoldersMustBeUniqueValidationMessage())
					Exit For
				Else
					vUrlFoldersList.Add(pServiceEndpoint.UrlFolder.ToLower)
				End If
			Next

			If DefaultUrlFolder = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("DefaultUrlFolder"))

			' The bounds are inclusive: 5 and 1440 minutes (24 hours) pass, while 4.5 or 1441
			' minutes fail.
			If SessionTimeout.TotalMinutes < 5 OrElse SessionTimeout.TotalMinutes > 1440 Then pResult.AddValidationMessage(CreateSessionTimeoutMustBeBetween5And1440MinutesValidationMessage())
		End Sub

		''' <summary>
		''' The message text is a localization key, built from the entity type's root namespace plus
		''' ".ValidationMessage.&lt;Name&gt;" and wrapped in "[@" and "@]". The three factories
		''' below follow the same pattern.
		''' </summary>
		Protected Function CreateHttpPortAndHttpsPortCannotBeEqualValidationMessage() As EntityValidationMessage
			Return New EntityValidationMessage(Me, New LocalizableString("[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".ValidationMessage.HttpPortAndHttpsPortCannotBeEqual@]"))
		End Function

		Protected Function CreateManagementServiceEndpointMissingValidationMessage() As EntityValidationMessage
			Return New EntityValidationMessage(Me, New LocalizableString("[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".ValidationMessage.ManagementServiceEndpointMissing@]"))
		End Function

		Protected Function CreateServiceEndpointUrlFoldersMustBeUniqueValidationMessage() As EntityValidationMessage
			Return New EntityValidationMessage(Me, New LocalizableString("[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".ValidationMessage.ServiceEndpointUrlFoldersMustBeUnique@]"))
		End Function

		Protected Function CreateSessionTimeoutMustBeBetween5And1440MinutesValidationMessage() As EntityValidationMessage
			Return New EntityValidationMessage(Me, New LocalizableString("[@" & LocalizationSupporter.GetEntityTypeRootNamespace(Me) & ".ValidationMessage.SessionTimeoutMustBeBetween5And1440Minutes@]"))
		End Function

		''' <summary>
		''' Returns the first stored ServerConfiguration, or Nothing if the repository has none.
		''' </summary>
		Friend Shared Function Read() As ServerConfiguration
			Return Runtime.RuntimeContext.Repository.QueryEntities(Of ServerConfiguration).FirstOrDefault
		End Function

		''' <summary>
		''' An explicit credentials object wins. Only when it is Nothing does the method fall back
		''' to the username of the stored server configuration, which then has to exist.
		''' </summary>
		Friend Shared Function GetEffectiveAccountName(pCredentials As Credentials) As String
			If pCredentials Is Nothing Then
				Return Read.Credentials.Username
			Else
				Return pCredentials.Username
			End If
		End Function

		''' <summary>
		''' Mirrors GetEffectiveAccountName: it falls back to the stored configuration's password
		''' when no credentials are passed, and returns the plain text in both cases.
		''' </summary>
		Friend Shared Function GetEffectivePassword(pCredentials As Credentials) As String
			If pCredentials Is Nothing Then
				Return Read.Credentials.Password.PlainText
			Else
				Return pCredentials.Password.PlainText
			End If
		End Function

		''' <summary>
		''' Uses the current UTC time as the creation time.
		''' </summary>
		Friend Function GetEffectiveReportDocumentExpirationDateTimeUtc() As DateTime
			Return GetEffectiveReportDocumentExpirationDateTimeUtc(DateTime.UtcNow)
		End Function

		''' <summary>
		''' With expiry disabled the result is the neutralized DateTime.MaxValue, meaning the
		''' document never expires. With expiry enabled and the 365-day default, a document created
		''' now expires 365 days from now.
		''' </summary>
		Friend Function GetEffectiveReportDocumentExpirationDateTimeUtc(pCreationDateTimeUtc As DateTime) As DateTime
			If Not ActivateDefaultTimeBasedLibraryReportDocumentExpiration Then
				Return DateTimeSupporter.GetNeutralDateTime(DateTime.MaxValue)
			Else
				Return DateTimeSupporter.GetNeutralDateTime(pCreationDateTimeUtc.Add(DefaultMaximumLibraryReportDocumentAge))
			End If
		End Function

		''' <summary>
		''' Sorting by UrlFolder keeps the result independent of list order. The output is each
		''' endpoint's GetHash joined one per line, so any change to a single endpoint, or any added
		''' or removed endpoint, changes the string.
		''' </summary>
		Friend Function GetServiceEndpointsHash() As String
			Dim vStringBuilder As New StringBuilder

			For Each qEndpoint In (From q In Me.ServiceEndpoints Order By q.UrlFolder)
				vStringBuilder.AppendLine(qEndpoint.GetHash)
			Next

			Return vStringBuilder.ToString
		End Function
#End Region
	End Class

	''' <summary>
	''' A Qlik Sense app datasource that connects to a server by host, port, protocol and virtual
	''' proxy path. How it authenticates depends on AuthenticationType.
	''' </summary>
	Friend Class QlikSenseServerAppDatasource
		Inherits QlikSenseAppDatasource

#Region "Nested Classes"
		''' <summary>
		''' These values are stored as a Byte, so changing the existing numbers would change how
		''' saved datasources are read back.
		''' </summary>
		Friend Enum QlikSenseServerAppDatasourceAuthenticationType As Byte
			ServiceAccount = 0
			CustomWindowsAccount = 1
			Impersonation = 2
		End Enum
#End Region

#Region "Properties"
		<EntityProperty()>
		Friend Property Host As String = String.Empty

		<EntityProperty()>
		Friend Property Port As Short = 443

		<EntityProperty()>
		Friend Property Protocol As WebProtocol = WebProtocol.Https

		<EntityProperty()>
		Friend Property VirtualProxyPath As String = String.Empty

		<EntityProperty()>
		Friend Property AuthenticationType As QlikSenseServerAppDatasourceAuthenticationType = QlikSenseServerAppDatasourceAuthenticationType.ServiceAccount

		<EntityProperty()>
		Friend Property Credentials As Credentials = Nothing

		<EntityProperty(EntityPropertyFeature.InternalSecret)>
		Friend Property JwtPrivateKeyPem As String = String.Empty

		<EntityProperty()>
		Friend Property DefaultUserDirectory As String = String.Empty

		<EntityProperty()>
		Friend Property DefaultUserId As String = String.Empty

		<EntityProperty()>
		Friend Property AppId As String = String.Empty
#End Region

#Region "Helpers"
		''' <summary>
		''' JwtPrivateKeyPem, DefaultUserDirectory and DefaultUserId are required only in
		''' Impersonation mode. AppId is required in every mode.
		''' </summary>
		Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
			MyBase.CollectValidationMessages(pResult)

			If AuthenticationType = QlikSenseServerAppDatasourceAuthenticationType.Impersonation Then
				If JwtPrivateKeyPem = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("JwtPrivateKeyPem"))
				If DefaultUserDirectory = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("DefaultUserDirectory"))
				If DefaultUserId = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("DefaultUserId"))
			End If

			If AppId = String.Empty Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("AppId"))
		End Sub

		''' <summary>
		''' Extends the base feature list and adds Impersonation only when that authentication mode
		''' is selected.
		''' </summary>
		Friend Overrides Function GetFeatures() As DatasourceFeature()
			Dim vList As New List(Of DatasourceFeature)
			vList.AddRange(MyBase.GetFeatures)

			If Me.AuthenticationType = QlikSenseServerAppDatasourceAuthenticationType.Impersonation Then
				vList.Add(DatasourceFeature.Impersonation)
			End If

			Return vList.ToArray
		End Function

		''' <summary>
		''' Declares SubjectOrAccountIdentifier as the only identity type this datasource accepts.
		''' </summary>
		Friend Overrides Function GetSupportedIdentityTypes() As DatasourceIdentityType()
			Return {DatasourceIdentityType.SubjectOrAccountIdentifier}
		End Function

		Friend Overrides Function GetAppId() As String
			Return Me.AppId
		End Function

		''' <summary>
		''' Each mode passes a different set of connector arguments. Only Impersonation passes an
		''' identity and the JWT key, while the other two modes pass a username and password
		''' instead.
		''' </summary>
		Friend Overrides Function CreateQsConnection(pIdentity As UserIdentity) As QsConnector
			Select Case Me.AuthenticationType
				Case QlikSenseServerAppDatasourceAuthenticationType.ServiceAccount
					' Service-account mode reads the stored server configuration on every call, so
					' changed global credentials take effect on the next connection.
					Dim vServerConfiguration = ServerConfiguration.Read
					Return New QsEoWConnector(Host, Port, VirtualProxyPath, Protocol, vServerConfiguration.Credentials.Username, vServerConfiguration.Credentials.Password.PlainText, Nothing, String.Empty)
				Case QlikSenseServerAppDatasourceAuthenticationType.CustomWindowsAccount
					Return New QsEoWConnector(Host, Port, VirtualProxyPath, Protocol, Me.Credentials.Username, Me.Credentials.Password.PlainText, Nothing, String.Empty)
				Case QlikSenseServerAppDatasourceAuthenticationType.Impersonation
					' The username and password stay empty. The caller's identity is used when one
					' is given; otherwise a UserIdentity is built from DefaultUserDirectory and
					' DefaultUserId, which is why validation requires both in this mode.
					Return New QsEoWConnector(Host, Port, VirtualProxyPath, Protocol, String.Empty, String.Empty, If(pIdentity Is Nothing, New UserIdentity(DefaultUserDirectory, DefaultUserId), pIdentity), JwtPrivateKeyPem)
				Case Else
					' Reached only for a stored byte value that matches none of the three defined
					' modes.
					Throw New Exception($"The authentication type '{AuthenticationType}' is not supported.")
			End Select
		End Function
#End Region
	End Class

End Namespace
