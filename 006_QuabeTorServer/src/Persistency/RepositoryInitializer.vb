Imports System.Data.SQLite
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime

Namespace Persistency

  ''' <summary>
  ''' Creates a repository that does not exist yet: the SQLite file with the tables the repository
  ''' code reads and writes (Meta, Entity, Content, Index, Reference), the view the execution
  ''' calendar reads its past task executions from, at the current version, and
  ''' then the singletons and root entities that the start reads.
  ''' </summary>
  Friend NotInheritable Class RepositoryInitializer

    ''' <summary>The name of the file, beside the repository, that receives the first administrator password.</summary>
    Friend Const AdministratorPasswordFileName As String = "AdministratorPassword.txt"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Turns a path built with "\" into one the native SQLite library opens on this platform;
    ''' MONO_IOMAP maps managed file access only.
    ''' </summary>
    Friend Shared Function GetNativePath(pPath As String) As String
      If System.IO.Path.DirectorySeparatorChar = "\"c Then Return pPath
      Return pPath.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>The statements that create an empty repository.</summary>
    Friend Shared ReadOnly Property SchemaStatements As String() = {
      "CREATE TABLE IF NOT EXISTS [Meta] ([Version] INTEGER NOT NULL)",
      "CREATE TABLE IF NOT EXISTS [Entity] ([Id] TEXT NOT NULL PRIMARY KEY, [Type] TEXT NOT NULL)",
      "CREATE INDEX IF NOT EXISTS [IX_Entity_Type] ON [Entity] ([Type])",
      "CREATE TABLE IF NOT EXISTS [Content] ([EntityId] TEXT NOT NULL PRIMARY KEY, [Content] BLOB)",
      "CREATE TABLE IF NOT EXISTS [Index] ([EntityId] TEXT NOT NULL, [Container] TEXT NOT NULL, [Value] TEXT)",
      "CREATE INDEX IF NOT EXISTS [IX_Index_EntityId_Container] ON [Index] ([EntityId], [Container])",
      "CREATE INDEX IF NOT EXISTS [IX_Index_Container_Value] ON [Index] ([Container], [Value])",
      "CREATE TABLE IF NOT EXISTS [Reference] ([ReferencingRootEntityId] TEXT NOT NULL, [ReferencingRootEntityType] TEXT NOT NULL, [ReferencingEntityId] TEXT, [ReferencingEntityType] TEXT, [ReferenceContainer] TEXT, [ReferencedEntityId] TEXT NOT NULL, [ReferencedEntityType] TEXT, [CascadedDeletion] BOOLEAN NOT NULL DEFAULT 0, [CascadedRemoval] BOOLEAN NOT NULL DEFAULT 0)",
      "CREATE INDEX IF NOT EXISTS [IX_Reference_Referencing] ON [Reference] ([ReferencingRootEntityId])",
      "CREATE INDEX IF NOT EXISTS [IX_Reference_Referenced] ON [Reference] ([ReferencedEntityId])",
      "CREATE VIEW IF NOT EXISTS [ExecutionCalendar_PastTaskExecutions] AS SELECT [Entity].[Id] AS [Id], [Entity].[Type] AS [Type], [Content].[Content] AS [Content], CAST([Start].[Value] AS INTEGER) AS [StartDateTimeUtc], CAST([End].[Value] AS INTEGER) AS [EndDateTimeUtc], CAST([Result].[Value] AS INTEGER) AS [Result], [User].[Value] AS [User], [Workspace].[Value] AS [Workspace], [Report].[Value] AS [Report], [Task].[Value] AS [Task] FROM [Entity] LEFT JOIN [Content] ON [Content].[EntityId]=[Entity].[Id]" &
        " LEFT JOIN [Index] AS [Start] ON [Start].[EntityId]=[Entity].[Id] AND [Start].[Container]='StartDateTimeUtc' LEFT JOIN [Index] AS [End] ON [End].[EntityId]=[Entity].[Id] AND [End].[Container]='EndDateTimeUtc' LEFT JOIN [Index] AS [Result] ON [Result].[EntityId]=[Entity].[Id] AND [Result].[Container]='Result'" &
        " LEFT JOIN [Index] AS [User] ON [User].[EntityId]=[Entity].[Id] AND [User].[Container]='User' LEFT JOIN [Index] AS [Workspace] ON [Workspace].[EntityId]=[Entity].[Id] AND [Workspace].[Container]='Workspace' LEFT JOIN [Index] AS [Report] ON [Report].[EntityId]=[Entity].[Id] AND [Report].[Container]='Report' LEFT JOIN [Index] AS [Task] ON [Task].[EntityId]=[Entity].[Id] AND [Task].[Container]='Task'" &
        " WHERE [Entity].[Type] IN ('PastScheduledTaskExecution', 'PastInitiatedTaskExecution', 'PastRequestedTaskExecution', 'PastScheduledAlertTaskExecution', 'PastScheduledSubscriptionTaskExecution')"
    }

    ''' <summary>
    ''' Creates the repository file at pFilePath with the schema and pVersionNumber, unless the
    ''' file exists already. Returns whether it was created.
    ''' </summary>
    Friend Shared Function CreateIfMissing(pFilePath As String, pVersionNumber As Long) As Boolean
      If System.IO.File.Exists(pFilePath) Then Return False
      System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(GetNativePath(pFilePath)))
      Using lConnection As New SQLiteConnection("Data Source=" & GetNativePath(pFilePath) & ";Version=3")
        lConnection.Open()
        Using lTransaction = lConnection.BeginTransaction()
          For Each lStatement In SchemaStatements
            Using lCommand As New SQLiteCommand(lStatement, lConnection, lTransaction)
              lCommand.ExecuteNonQuery()
            End Using
          Next
          Using lCommand As New SQLiteCommand("INSERT INTO [Meta] ([Version]) VALUES (@Version)", lConnection, lTransaction)
            lCommand.Parameters.AddWithValue("Version", pVersionNumber)
            lCommand.ExecuteNonQuery()
          End Using
          lTransaction.Commit()
        End Using
      End Using
      Return True
    End Function

    ''' <summary>
    ''' Persists each singleton and root entity the start reads that the repository lacks: the
    ''' server configuration (its service account is the account the server runs as, which setup
    ''' stores on Windows), the instance and licence configurations, the languages English and
    ''' German, a workspace and an administrator. The administrator's generated password is
    ''' written once to Data\AdministratorPassword.txt.
    ''' </summary>
    Friend Shared Sub EnsureRootEntities(pRepository As Repository)
      If pRepository.QueryEntities(Of ServerConfiguration)().FirstOrDefault() Is Nothing Then
        Dim lServerConfiguration As New ServerConfiguration With {
          .EnableHttp = True,
          .FullyQualifiedDomainName = System.Net.Dns.GetHostName(),
          .DefaultUrlFolder = "Management",
          .Credentials = New Credentials With {.Type = Credentials.CredentialsType.Windows, .Username = My.Computer.Name & "\" & Environment.UserName}
        }
        lServerConfiguration.ServiceEndpoints.Add(New ServiceEndpoint With {.UrlFolder = "Management", .ServiceTypeName = "ManagementService", .AuthenticationMethod = Http.HttpAuthenticationMethod.Custom})
        lServerConfiguration.ServiceEndpoints.Add(New ServiceEndpoint With {.UrlFolder = "Hub", .ServiceTypeName = "HubService", .AuthenticationMethod = Http.HttpAuthenticationMethod.Custom})
        lServerConfiguration.ServiceEndpoints.Add(New ServiceEndpoint With {.UrlFolder = "Api", .ServiceTypeName = "ApiService", .AuthenticationMethod = Http.HttpAuthenticationMethod.AccessKey})
        ThrowOnFailure(pRepository.PersistEntity(lServerConfiguration), "ServerConfiguration")
      End If

      If pRepository.QueryEntities(Of InstanceConfiguration)().FirstOrDefault() Is Nothing Then
        ThrowOnFailure(pRepository.PersistEntity(New InstanceConfiguration), "InstanceConfiguration")
      End If

      ' Every other singleton (backup, deployment, data exchange, localization, the datasource
      ' configurations, statistics) starts with the defaults its class sets.
      For Each lType In GetType(SingletonEntity).Assembly.GetTypes().Where(Function(qType) qType.IsSubclassOf(GetType(SingletonEntity)) AndAlso Not qType.IsAbstract).OrderBy(Function(qType) qType.Name)
        If Not pRepository.QueryEntities(lType).Any() Then
          ThrowOnFailure(pRepository.PersistEntity(DirectCast(Activator.CreateInstance(lType), RootEntity)), lType.Name)
        End If
      Next

      If pRepository.QueryEntities(Of LicenseConfiguration)().FirstOrDefault() Is Nothing Then
        ThrowOnFailure(pRepository.PersistEntity(New LicenseConfiguration), "LicenseConfiguration")
      End If

      Dim lLanguages = pRepository.QueryEntities(Of Language)()
      If Not lLanguages.Any() Then
        ThrowOnFailure(pRepository.PersistEntity(New Language With {.Code = "en", .Name = "English"}), "Language en")
        ThrowOnFailure(pRepository.PersistEntity(New Language With {.Code = "de", .Name = "Deutsch"}), "Language de")
      End If

      If pRepository.QueryEntities(Of Workspace)().FirstOrDefault() Is Nothing Then
        ThrowOnFailure(pRepository.PersistEntity(New Workspace With {.Name = "Default"}), "Workspace")
      End If

      If Not pRepository.QueryEntities(Of User)().Any(Function(qUser) qUser.Type = Security.UserType.Administrator) Then
        Dim lPassword As String = Cryptography.CryptographySupporter.CreateRandomAlphaNumericString(16)
        Dim lAdministrator As New User With {
          .Name = "Administrator",
          .Type = Security.UserType.Administrator,
          .Language = pRepository.QueryEntities(Of Language)().OrderBy(Function(qLanguage) If(qLanguage.Code = "en", 0, 1)).First(),
          .HasCustomCredentials = True,
          .CustomUsername = "admin",
          .CustomPassword = Data.EncryptedString.FromPlainText(lPassword)
        }
        ThrowOnFailure(pRepository.PersistEntity(lAdministrator), "Administrator")
        System.IO.File.WriteAllText(RuntimeContext.DataDirectoryPath & "\" & AdministratorPasswordFileName,
                                    "admin" & Environment.NewLine & lPassword & Environment.NewLine)
      End If
    End Sub

    Private Shared Sub ThrowOnFailure(pResult As RepositoryOperationResult, pWhat As String)
      If Not pResult.Success Then
        If pResult.Type = RepositoryOperationResult.RepositoryOperationResultType.Exception AndAlso pResult.Exception IsNot Nothing Then
          Throw New System.Exception("The fresh repository could not store its " & pWhat & ".", pResult.Exception)
        End If
        Dim lDetails As String = String.Empty
        If pResult.ValidationResult IsNot Nothing Then
          lDetails = ": " & String.Join("; ", pResult.ValidationResult.ValidationMessages.Select(Function(qMessage) qMessage.Entity?.GetType().Name & " " & qMessage.Content?.GetLocalizedText(RuntimeContext.GetLanguageDictionary("en"))))
        End If
        Throw New System.Exception("The fresh repository could not store its " & pWhat & " (" & pResult.Type.ToString() & ")" & lDetails)
      End If
    End Sub

  End Class

End Namespace
