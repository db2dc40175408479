' Represents one user as a persisted entity: properties marked EntityProperty are stored, and
' properties marked Indexed include every field the shared lookups filter on. The constructor
' fills neutral defaults. CollectValidationMessages then decides which of those defaults must be
' replaced before the user is valid. The shared Get functions query RuntimeContext.Repository and
' return the first match or Nothing. The formatting and time helpers pass this user's Culture and
' TimeZone on. Every authorization member forwards to SecuritySupporter.Authorizations with Me as
' the user.
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Communication
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Runtime
Imports System.Globalization

Namespace Persistency.Entities
   Friend Class User
      Inherits UserContainer
      Implements IHaveAName

      ''' <summary>
      ''' Language, UserDirectory and IdentityProvider start as Nothing, and a Nothing Language
      ''' fails validation, so a new user must be given one before it is valid. TimeZone and Culture
      ''' are taken from the server process at construction time. CustomPassword starts as an
      ''' encrypted empty string rather than Nothing, so validation has an object to read PlainText
      ''' from.
      ''' </summary>
      Public Sub New()
         MyBase.New()

         Name = String.Empty
         MatchCode = String.Empty
         Type = UserType.StandardUser
         Language = Nothing
         EMailAddress = String.Empty
         TimeZone = TimeZoneInfo.Local
         Culture = CultureInfo.CurrentCulture
         ThemeName = "Default"
         UserDirectory = Nothing
         UserDirectoryId = String.Empty
         IdentityProvider = Nothing
         IdentityProviderId = String.Empty
         HasWindowsAccount = False
         WindowsAccountName = String.Empty
         HasCustomCredentials = False
         CustomUsername = String.Empty
         CustomPassword = EncryptedString.FromPlainText(String.Empty)
      End Sub

      ''' <summary>
      ''' A private explicit implementation that exposes the Friend Name through IHaveAName, so
      ''' callers holding only the interface still see the name.
      ''' </summary>
      Private ReadOnly Property IHaveAName_Name As String Implements IHaveAName.Name
         Get
            Return Name
         End Get
      End Property

      <EntityProperty(EntityPropertyFeature.Indexed)>
      Friend Property Name As String

      <EntityProperty(EntityPropertyFeature.Indexed)>
      Friend Property MatchCode As String

      <EntityProperty(EntityPropertyFeature.Indexed)>
      Friend Property Type As UserType

      <EntityProperty>
      Friend Property Language As Language

      <EntityProperty(EntityPropertyFeature.Indexed)>
      Friend Property EMailAddress As String

      <EntityProperty>
      Friend Property TimeZone As TimeZoneInfo

      <EntityProperty>
      Friend Property Culture As CultureInfo

      <EntityProperty>
      Friend Property ThemeName As String

      ''' <summary>
      ''' Both the reference and its string Id are stored, and validation requires neither, so a
      ''' user may have no directory at all.
      ''' </summary>
      <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
      Friend Property UserDirectory As UserDirectory

      <EntityProperty(EntityPropertyFeature.Indexed)>
      Friend Property UserDirectoryId As String

      <EntityProperty(EntityPropertyFeature.Indexed, EntityPropertyFeature.CascadedDeletion)>
      Friend Property IdentityProvider As IdentityProvider

      <EntityProperty(EntityPropertyFeature.Indexed)>
      Friend Property IdentityProviderId As String

      <EntityProperty(EntityPropertyFeature.Indexed)>
      Friend Property HasWindowsAccount As Boolean

      <EntityProperty(EntityPropertyFeature.Indexed)>
      Friend Property WindowsAccountName As String

      <EntityProperty(EntityPropertyFeature.Indexed)>
      Friend Property HasCustomCredentials As Boolean

      <EntityProperty(EntityPropertyFeature.Indexed)>
      Friend Property CustomUsername As String

      ''' <summary>
      ''' Validation reads PlainText from this value only when HasCustomCredentials is True.
      ''' </summary>
      <EntityProperty(EntityPropertyFeature.InternalSecret)>
      Friend Property CustomPassword As EncryptedString

      ''' <summary>
      ''' The base messages are collected first. Each later check adds its own message
      ''' independently, so one call can report several problems; for example, an empty Name
      ''' together with a Nothing Language yields two messages.
      ''' </summary>
      Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
         MyBase.CollectValidationMessages(pResult)

         If (Name = String.Empty) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Name)))
         ' An empty address is accepted; a non-empty one must pass IsValidEMailAddress or a format
         ' message is added.
         If (EMailAddress <> String.Empty) And Not EMailSupporter.IsValidEMailAddress(EMailAddress) Then pResult.AddValidationMessage(CreatePropertyMustHaveCorrectFormatValidationMessage(NameOf(EMailAddress)))
         If (Language Is Nothing) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Language)))
         If (TimeZone Is Nothing) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(TimeZone)))
         If (Culture Is Nothing) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(Culture)))

         ' WindowsAccountName is required only while HasWindowsAccount is True; a leftover name
         ' with the flag False is never checked.
         If HasWindowsAccount AndAlso (WindowsAccountName = String.Empty) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(WindowsAccountName)))

         ' With custom credentials switched on, both a username and a non-empty decrypted password
         ' are required; with the flag off, neither is checked.
         If HasCustomCredentials Then
            If (CustomUsername = String.Empty) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(CustomUsername)))
            If (CustomPassword.PlainText = String.Empty) Then pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage(NameOf(CustomPassword)))
         End If
      End Sub

      ''' <summary>
      ''' Matches MatchCode ignoring case, so "ABC" finds a user stored as "abc". FirstOrDefault
      ''' gives Nothing when no user matches, and only the first result when several do.
      ''' </summary>
      Friend Shared Function GetByMatchCode(pMatchCode As String) As Entities.User
         Dim lConditions = New List(Of EntityQueryComponent)
         lConditions.Add(New EntityPropertyQueryCondition(NameOf(MatchCode), EntityPropertyQueryOperator.EqualsCaseInsensitive, pMatchCode))

         Return RuntimeContext.Repository.QueryEntities(Of User)(lConditions.ToArray).FirstOrDefault
      End Function

      ''' <summary>
      ''' The HasCustomCredentials condition excludes users whose username matches but whose custom
      ''' credentials are switched off, so a stale username cannot be used for a lookup.
      ''' </summary>
      Friend Shared Function GetByCustomUsername(pUsername As String) As Entities.User
         Dim lConditions = New List(Of EntityQueryComponent)
         lConditions.Add(New EntityPropertyQueryCondition(NameOf(HasCustomCredentials), EntityPropertyQueryOperator.Equals, True))
         lConditions.Add(New EntityPropertyQueryCondition(NameOf(CustomUsername), EntityPropertyQueryOperator.EqualsCaseInsensitive, pUsername))

         Return RuntimeContext.Repository.QueryEntities(Of User)(lConditions.ToArray).FirstOrDefault
      End Function

      ''' <summary>
      ''' As with custom usernames, the account name only counts while HasWindowsAccount is True,
      ''' and the comparison ignores case.
      ''' </summary>
      Friend Shared Function GetByWindowsAccountName(pAccountName As String) As Entities.User
         Dim lConditions = New List(Of EntityQueryComponent)
         lConditions.Add(New EntityPropertyQueryCondition(NameOf(HasWindowsAccount), EntityPropertyQueryOperator.Equals, True))
         lConditions.Add(New EntityPropertyQueryCondition(NameOf(WindowsAccountName), EntityPropertyQueryOperator.EqualsCaseInsensitive, pAccountName))

         Return RuntimeContext.Repository.QueryEntities(Of User)(lConditions.ToArray).FirstOrDefault
      End Function

      Friend Overrides Function GetName() As String
         Return Name
      End Function

      ''' <summary>
      ''' Seen as a UserContainer, a single user contains exactly itself, so the result is a fresh
      ''' one-element list.
      ''' </summary>
      Friend Overrides Function GetUsers() As IEnumerable(Of User)
         Dim lResult = New List(Of User)
         lResult.Add(Me)

         Return lResult
      End Function

      ''' <summary>
      ''' These formatting helpers all pass this user's Culture, so the same value can render
      ''' differently for two users.
      ''' </summary>
      Friend Function FormatNumber(pValue As Double, pFormatString As String) As String
         Return FormattingSupporter.FormatNumber(pValue, pFormatString, Culture)
      End Function

      Friend Function FormatShortDate(pValue As Date) As String
         Return FormattingSupporter.FormatShortDate(pValue, Culture)
      End Function

      Friend Function FormatShortTime(pValue As Date) As String
         Return FormattingSupporter.FormatShortTime(pValue, Culture)
      End Function

      ''' <summary>
      ''' The separator that joins the date part and the time part defaults to a single space.
      ''' </summary>
      Friend Function FormatShortDateTime(pValue As Date, Optional pSeparator As String = " ") As String
         Return FormattingSupporter.FormatShortDateTime(pValue, Culture, pSeparator)
      End Function

      Friend Function FormatLongTime(pValue As Date) As String
         Return FormattingSupporter.FormatLongTime(pValue, Culture)
      End Function

      ''' <summary>
      ''' The current UTC time is converted into the user's TimeZone before .Date truncates it to
      ''' midnight. The result is therefore the user's local calendar date, which can differ from
      ''' the UTC date: 23:30 UTC falls on the next day in a zone at UTC+2.
      ''' </summary>
      Friend Function GetCurrentLclDate() As Date
         Return ConvertUtcToLclDateTime(Date.UtcNow).Date
      End Function

      Friend Function GetCurrentLclDateTime() As Date
         Return ConvertUtcToLclDateTime(Date.UtcNow)
      End Function

      ''' <summary>
      ''' The days, and presumably their order, come from DateTimeSupporter based on this user's
      ''' Culture.
      ''' </summary>
      Friend Function GetDaysOfWeek() As IEnumerable(Of DayOfWeek)
         Return DateTimeSupporter.GetDaysOfWeek(Culture)
      End Function

      ''' <summary>
      ''' The input is treated as UTC and shifted into this user's TimeZone; both current-time
      ''' helpers rely on it.
      ''' </summary>
      Friend Function ConvertUtcToLclDateTime(pValue As Date) As Date
         Return DateTimeSupporter.ConvertToLcl(pValue, TimeZone)
      End Function

      Friend Function GetWorkspaceAuthorization(pWorkspace As Workspace) As EffectiveWorkspaceAuthorization
         Return SecuritySupporter.Authorizations.GetWorkspaceAuthorization(Me, pWorkspace)
      End Function

      ''' <summary>
      ''' Builds the union of the workspaces granted for each permission, dropping duplicates by Id
      ''' and keeping first-seen order. For example, if A yields W1 and W2 and B yields W2 and W3,
      ''' the result is W1, W2, W3. No permissions give an empty list.
      ''' </summary>
      Friend Function PerformWorkspaceAuthorization(ParamArray pPermissions As WorkspaceAuthorization.WorkspacePermission()) As IEnumerable(Of Workspace)
         Dim lResult = New List(Of Workspace)
         Dim lIds = New List(Of Guid)

         For Each lPermission In pPermissions
            For Each lWorkspace In SecuritySupporter.Authorizations.GetWorkspaces(Me, lPermission)
               If Not lIds.Contains(lWorkspace.Id) Then
                  lResult.Add(lWorkspace)
                  lIds.Add(lWorkspace.Id)
               End If
            Next
         Next

         Return lResult
      End Function

      ''' <summary>
      ''' Unlike the ParamArray overload, this one hands all four permission arrays to
      ''' SecuritySupporter in a single call and returns its EntityList as it is.
      ''' </summary>
      Friend Function PerformWorkspaceAuthorization(pDatasourcePermissions As DatasourceAuthorization.DatasourcePermission(), pReportPermissions As ReportAuthorization.ReportPermission(), pTaskPermissions As TaskAuthorization.TaskPermission(), pWorkspacePermissions As WorkspaceAuthorization.WorkspacePermission()) As EntityList(Of Workspace)
         Return SecuritySupporter.Authorizations.GetWorkspaces(Me, pDatasourcePermissions, pReportPermissions, pTaskPermissions, pWorkspacePermissions)
      End Function

      Friend Function HasWorkspaceAuthorization(pPermission As WorkspaceAuthorization.WorkspacePermission) As Boolean
         Return SecuritySupporter.Authorizations.HasWorkspaceAuthorization(Me, pPermission)
      End Function

      ''' <summary>
      ''' The ParamArray overloads are told apart only by the enum type of the permissions passed,
      ''' so the argument type decides which check runs.
      ''' </summary>
      Friend Function HasWorkspaceAuthorization(ParamArray pDatasourcePermissions As DatasourceAuthorization.DatasourcePermission()) As Boolean
         Return SecuritySupporter.Authorizations.HasWorkspaceAuthorization(Me, pDatasourcePermissions)
      End Function

      Friend Function HasWorkspaceAuthorization(ParamArray pReportPermissions As ReportAuthorization.ReportPermission()) As Boolean
         Return SecuritySupporter.Authorizations.HasWorkspaceAuthorization(Me, pReportPermissions)
      End Function

      Friend Function HasWorkspaceAuthorization(ParamArray pTaskPermissions As TaskAuthorization.TaskPermission()) As Boolean
         Return SecuritySupporter.Authorizations.HasWorkspaceAuthorization(Me, pTaskPermissions)
      End Function

      Friend Function HasWorkspaceAuthorization(pDatasourcePermissions As DatasourceAuthorization.DatasourcePermission(), pReportPermissions As ReportAuthorization.ReportPermission(), pTaskPermissions As TaskAuthorization.TaskPermission()) As Boolean
         Return SecuritySupporter.Authorizations.HasWorkspaceAuthorization(Me, pDatasourcePermissions, pReportPermissions, pTaskPermissions)
      End Function

      ''' <summary>
      ''' Checks workspace permissions against one given workspace, rather than across all
      ''' workspaces as the overloads above do.
      ''' </summary>
      Friend Function HasWorkspaceAuthorization(pWorkspace As Workspace, ParamArray pPermissions As WorkspaceAuthorization.WorkspacePermission()) As Boolean
         Return SecuritySupporter.Authorizations.HasWorkspaceAuthorization(Me, pWorkspace, pPermissions)
      End Function

      ''' <summary>
      ''' The datasource, report and task members below all work per workspace: each Get returns the
      ''' effective authorizations, and each Has tests the given permissions.
      ''' </summary>
      Friend Function GetDatasourceAuthorizations(pWorkspace As Workspace) As IEnumerable(Of EffectiveDatasourceAuthorization)
         Return SecuritySupporter.Authorizations.GetDatasourceAuthorizations(Me, pWorkspace)
      End Function

      Friend Function HasDatasourceAuthorization(pWorkspace As Workspace, ParamArray pPermissions As DatasourceAuthorization.DatasourcePermission()) As Boolean
         Return SecuritySupporter.Authorizations.HasDatasourceAuthorization(Me, pWorkspace, pPermissions)
      End Function

      Friend Function GetReportAuthorizations(pWorkspace As Workspace) As IEnumerable(Of EffectiveReportAuthorization)
         Return SecuritySupporter.Authorizations.GetReportAuthorizations(Me, pWorkspace)
      End Function

      Friend Function HasReportAuthorization(pWorkspace As Workspace, ParamArray pPermissions As ReportAuthorization.ReportPermission()) As Boolean
         Return SecuritySupporter.Authorizations.HasReportAuthorization(Me, pWorkspace, pPermissions)
      End Function

      Friend Function GetTaskAuthorizations(pWorkspace As Workspace) As IEnumerable(Of EffectiveTaskAuthorization)
         Return SecuritySupporter.Authorizations.GetTaskAuthorizations(Me, pWorkspace)
      End Function

      Friend Function HasTaskAuthorization(pWorkspace As Workspace, ParamArray pPermissions As TaskAuthorization.TaskPermission()) As Boolean
         Return SecuritySupporter.Authorizations.HasTaskAuthorization(Me, pWorkspace, pPermissions)
      End Function
   End Class
End Namespace
