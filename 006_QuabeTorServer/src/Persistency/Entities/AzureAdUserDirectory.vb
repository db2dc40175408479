' Holds the Azure AD app registration settings for one user directory, checks that they are filled
' in, and reads the directory's groups and users from Microsoft Graph. The nested connector gets
' an app-only access token when it is built and then issues blocking Graph requests with it.
' ReadContent creates one connector and lists the groups that have a configured query, then each
' group's members, and merges them into a UserDirectoryContent. TestConnection runs that same full
' read. GetUser separately maps a signed-in claims identity back to a stored User of this
' directory by its object id.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Claims
Imports System.Threading.Tasks
Imports Microsoft.Identity.Client
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Validation
Imports QuabeTor.Server.Runtime
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Persistency.Entities
#Region "Entity class"

Partial Friend Class AzureAdUserDirectory
  Inherits QueryableUserDirectory

#Region "Constructors"

  ''' <summary>
  ''' Defaults leave the tenant, client id and secret empty, so a new instance fails validation
  ''' until they are set; only the callback folder gets a usable value.
  ''' </summary>
  Public Sub New()
    Me.TenantId = String.Empty
    Me.ClientId = String.Empty
    Me.ClientSecret = EncryptedString.FromPlainText(String.Empty)
    Me.CallbackUrlFolder = "AuthenticationCallback/AzureAd"
    Me.HasCustomCallbackUrl = False
    Me.CustomCallbackUrl = String.Empty
  End Sub

#End Region

#Region "Persistent properties"

  <EntityProperty()>
  Friend Property TenantId As String

  <EntityProperty()>
  Friend Property ClientId As String

  ''' <summary>
  ''' Kept encrypted; its plain text is handed to the token builder when a connector is created.
  ''' </summary>
  <EntityProperty(EntityPropertyFeature.InternalSecret)>
  Friend Property ClientSecret As EncryptedString

  <EntityProperty()>
  Friend Property CallbackUrlFolder As String

  <EntityProperty()>
  Friend Property HasCustomCallbackUrl As Boolean

  <EntityProperty()>
  Friend Property CustomCallbackUrl As String

#End Region

#Region "Validation"

  ''' <summary>
  ''' Base-class messages are collected first, then one "cannot be empty" message is added for each
  ''' missing required setting.
  ''' </summary>
  Protected Overrides Sub CollectValidationMessages(pResult As EntityValidationResult)
    MyBase.CollectValidationMessages(pResult)

    If Me.TenantId = String.Empty Then
      pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("TenantId"))
    End If

    If Me.ClientId = String.Empty Then
      pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("ClientId"))
    End If

    If Me.ClientSecret.PlainText = String.Empty Then
      pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("ClientSecret"))
    End If

    If Me.CallbackUrlFolder = String.Empty Then
      pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("CallbackUrlFolder"))
    End If

    ' The custom callback URL is required only while HasCustomCallbackUrl is set; otherwise an
    ' empty value is accepted.
    If (Me.HasCustomCallbackUrl = True) AndAlso (Me.CustomCallbackUrl = String.Empty) Then
      pResult.AddValidationMessage(CreatePropertyCannotBeEmptyValidationMessage("CustomCallbackUrl"))
    End If
  End Sub

#End Region

#Region "Authentication"

  ''' <summary>
  ''' Returns the stored User of this directory whose UserDirectoryId equals the value of the first
  ''' claim whose type ends in "/objectidentifier". It returns Nothing when no such claim exists or
  ''' no stored user matches.
  ''' </summary>
  Friend Function GetUser(pIdentity As ClaimsIdentity) As User
    For Each lClaim As Claim In pIdentity.Claims
      ' Returns on the first matching claim, so any later object-identifier claims are never
      ' looked at.
      If lClaim.Type.EndsWith("/objectidentifier") Then Return RuntimeContext.Repository.QueryEntities(Of User)(New EntityPropertyQueryCondition("UserDirectory", EntityPropertyQueryOperator.Equals, Me), New EntityPropertyQueryCondition("UserDirectoryId", EntityPropertyQueryOperator.Equals, lClaim.Value)).FirstOrDefault()
    Next

    GetUser = Nothing
  End Function

#End Region

#Region "Standard methods"

  Friend Overrides Function ReadContent() As UserDirectory.UserDirectoryContent
    Dim lContent As UserDirectory.UserDirectoryContent = Nothing

    lContent = New UserDirectory.UserDirectoryContent(True, False, False)
    ' Using disposes the connector's HttpClient even when a Graph call throws part-way through the
    ' read.
    Using lConnector As AzureAdConnector = New AzureAdConnector(Me)
      For Each lGroup In lConnector.GetUserGroups
        For Each lMember In lConnector.GetGroupMembers(lGroup)
          lContent.AddOrUpdateUser(lMember)
          ' The group gets the entry that lContent holds for this directory id, looked up after
          ' AddOrUpdateUser, rather than the freshly parsed lMember.
          lGroup.Users.Add(lContent.GetUser(lMember.UserDirectoryId))
        Next

        ' A group whose members are all non-user objects ends up empty and is left out of the
        ' content.
        If lGroup.Users.Count <> 0 Then lContent.UserGroups.Add(lGroup)
      Next
    End Using

    ReadContent = lContent
  End Function

  ''' <summary>
  ''' Returns True only if the token request and the whole read succeed. On failure the exception
  ''' goes to pException; on success pException is left untouched.
  ''' </summary>
  Friend Function TestConnection(ByRef pException As Exception) As Boolean
    TestConnection = False

    Try
      Me.ReadContent()

      TestConnection = True
    Catch lException As Exception
      pException = lException
    End Try
  End Function

#End Region

#Region "Azure connector Class"

  ''' <summary>
  ''' Wraps one HttpClient that carries a bearer token for Microsoft Graph; every request blocks on
  ''' its task.
  ''' </summary>
  Protected Class AzureAdConnector
    Implements IDisposable

#Region "Private fields"
    Private _Directory As AzureAdUserDirectory = Nothing
    Private _Client As HttpClient = Nothing
#End Region

#Region "Internal properties"
    Private ReadOnly Property Directory As AzureAdUserDirectory
      Get
        Return Me._Directory
      End Get
    End Property

    Friend ReadOnly Property Client As HttpClient
      Get
        Return Me._Client
      End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Uses the client-credentials flow with the Graph ".default" scope. Wait blocks until the
    ''' token arrives, and a failure surfaces as an exception from Wait. The token is fetched once,
    ''' so it is reused for the connector's whole lifetime.
    ''' </summary>
    Friend Sub New(pDirectory As AzureAdUserDirectory)
      Dim lKey As String = String.Empty

      Dim lConfidentialClientApplication = ConfidentialClientApplicationBuilder.Create(pDirectory.ClientId).WithTenantId(pDirectory.TenantId).WithClientSecret(pDirectory.ClientSecret.PlainText).Build()
      Dim lResultTask As Task(Of AuthenticationResult) = lConfidentialClientApplication.AcquireTokenForClient(New String() {"https://graph.microsoft.com/.default"}).ExecuteAsync
      lResultTask.Wait()
      lKey = lResultTask.Result.AccessToken
      Me._Client = New HttpClient()
      Me.Client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("bearer", lKey)

      Me._Directory = pDirectory
    End Sub
#End Region

#Region "Invokations"
    ''' <summary>
    ''' Follows the group's /members pages and turns each user member into a new, unsaved User whose
    ''' type, time zone, culture and default language come from the group's query.
    ''' </summary>
    Friend Function GetGroupMembers(pUserGroup As UserGroup) As IEnumerable(Of User)
      Dim lUrl As String = String.Empty
      Dim lGetResult As Task(Of HttpResponseMessage) = Nothing
      Dim lStringResult As Task(Of String) = Nothing
      Dim lResult As List(Of User) = New List(Of User)
      Dim lFilter As UserDirectoryUserGroupQuery = Nothing
      Dim lGroupJson As JObject = Nothing

      ' Groups reach this method from GetUserGroups, which keeps only names that have a query, so
      ' lFilter is set on the ReadContent path.
      lFilter = Me.Directory.GetUserGroupQuery(pUserGroup.Name)
      lUrl = "https://graph.microsoft.com/v1.0/groups/" & pUserGroup.UserDirectoryId & "/members"
      Do
        lGetResult = Me.Client.GetAsync(lUrl)
        lGetResult.Wait()
        ' A non-success status throws here, which aborts the member listing and, through it,
        ' ReadContent.
        lGetResult.Result.EnsureSuccessStatusCode()
        lStringResult = lGetResult.Result.Content.ReadAsStringAsync
        lStringResult.Wait()

        lGroupJson = JsonConvert.DeserializeObject(lStringResult.Result)

        For Each lUserJSon As JToken In DirectCast(lGroupJson("value"), JArray)
          ' Members that are not users are skipped and never added.
          If lUserJSon.Value(Of String)("@odata.type") <> "#microsoft.graph.user" Then Continue For
          lResult.Add(New User)
          With lResult.Last
            .Name = lUserJSon.Value(Of String)("displayName")
            .Type = lFilter.MembersType
            .UserDirectory = Me.Directory
            .UserDirectoryId = lUserJSon.Value(Of String)("id")
            ' A user without a mail value gets an empty string instead of Nothing.
            .EMailAddress = If(lUserJSon.Value(Of String)("mail") Is Nothing, String.Empty, lUserJSon.Value(Of String)("mail"))
            .TimeZone = lFilter.TimeZone
            .Culture = lFilter.Culture
            ' Only the part before the first hyphen is passed on: "en-US" becomes "en". The
            ' group's default language is given as the fallback.
            If lUserJSon.Value(Of Object)("preferredLanguage") IsNot Nothing Then .Language = Language.FromCode(If(lUserJSon.Value(Of String)("preferredLanguage") Is Nothing, String.Empty, lUserJSon.Value(Of String)("preferredLanguage")).Split("-").First(), lFilter.DefaultLanguage)
            ' Covers both a missing preferredLanguage and a FromCode result of Nothing.
            If .Language Is Nothing Then .Language = lFilter.DefaultLanguage
          End With
        Next

        ' Graph returns a complete URL in @odata.nextLink, which replaces lUrl; the loop ends on
        ' the first page without one.
        If lGroupJson("@odata.nextLink") IsNot Nothing Then
          lUrl = lGroupJson("@odata.nextLink").Value(Of String)
        Else
          Exit Do
        End If
      Loop While True

      GetGroupMembers = lResult
    End Function

    ''' <summary>
    ''' Lists every group in the tenant page by page. It keeps only groups whose displayName has a
    ''' query from GetUserGroupQuery, so unconfigured groups are dropped here.
    ''' </summary>
    Friend Function GetUserGroups() As IEnumerable(Of UserGroup)
      Dim lUrl As String = String.Empty
      Dim lGetResult As Task(Of HttpResponseMessage) = Nothing
      Dim lStringResult As Task(Of String) = Nothing
      Dim lResult As List(Of UserGroup) = New List(Of UserGroup)
      Dim lValueJson As JObject = Nothing

      lUrl = "https://graph.microsoft.com/v1.0/groups"
      Do
        lGetResult = Me.Client.GetAsync(lUrl)
        lGetResult.Wait()
        lGetResult.Result.EnsureSuccessStatusCode()
        lStringResult = lGetResult.Result.Content.ReadAsStringAsync
        lStringResult.Wait()

        lValueJson = JsonConvert.DeserializeObject(lStringResult.Result)

        For Each lGroupJson As JToken In DirectCast(lValueJson("value"), JArray)
          If Me.Directory.GetUserGroupQuery(lGroupJson.Value(Of String)("displayName")) IsNot Nothing Then
            lResult.Add(New UserGroup)
            With lResult.Last
              .Name = lGroupJson.Value(Of String)("displayName")
              .UserDirectory = Me.Directory
              .UserDirectoryId = lGroupJson.Value(Of String)("id")
            End With
          End If
        Next

        If lValueJson("@odata.nextLink") IsNot Nothing Then
          lUrl = lValueJson("@odata.nextLink").Value(Of String)
        Else
          Exit Do
        End If
      Loop While True

      GetUserGroups = lResult
    End Function

    ''' <summary>
    ''' Asks Graph for the ids of the security groups the user belongs to, then resolves those ids
    ''' to group objects through the private overload, which applies the same name filter.
    ''' </summary>
    Friend Function GetUserGroups(pUserId As String) As IEnumerable(Of UserGroup)
      Dim lPost As JObject = Nothing
      Dim lContent As StringContent = Nothing
      Dim lGetResult As Task(Of HttpResponseMessage) = Nothing
      Dim lStringResult As Task(Of String) = Nothing
      Dim lResult As New List(Of String)

      lPost = New JObject
      lPost.Add("securityEnabledOnly", True)
      lContent = New StringContent(JsonConvert.SerializeObject(lPost))
      lContent.Headers.ContentType = New MediaTypeHeaderValue("application/json")
      lGetResult = Me.Client.PostAsync("https://graph.microsoft.com/v1.0/users/" & pUserId & "/getMemberGroups", lContent)
      lGetResult.Wait()
      lStringResult = lGetResult.Result.Content.ReadAsStringAsync
      lStringResult.Wait()

      ' The "value" array of getMemberGroups holds plain id strings, so each token is converted
      ' directly.
      For Each lGroupJson As JToken In DirectCast(JsonConvert.DeserializeObject(lStringResult.Result).Property("value").Value, JArray)
        lResult.Add(CStr(lGroupJson))
      Next

      GetUserGroups = Me.GetUserGroups(lResult)
    End Function

    ''' <summary>
    ''' Sends one getByIds request restricted to groups, for example
    ''' {"ids":["id1","id2"],"types":["group"]}, and keeps only the returned groups whose
    ''' displayName has a configured query.
    ''' </summary>
    Private Function GetUserGroups(pIds As IEnumerable(Of String)) As IEnumerable(Of UserGroup)
      Dim lPost As JObject = Nothing
      Dim lContent As StringContent = Nothing
      Dim lGetResult As Task(Of HttpResponseMessage) = Nothing
      Dim lStringResult As Task(Of String) = Nothing
      Dim lResult As List(Of UserGroup) = New List(Of UserGroup)

      lPost = New JObject
      lPost.Add("ids", New JArray)
      lPost.Add("types", New JArray)
      DirectCast(lPost.GetValue("types"), JArray).Add("group")
      For Each lId As String In pIds
        DirectCast(lPost.GetValue("ids"), JArray).Add(lId)
      Next
      lContent = New StringContent(JsonConvert.SerializeObject(lPost))
      lContent.Headers.ContentType = New MediaTypeHeaderValue("application/json")
      lGetResult = Me.Client.PostAsync("https://graph.microsoft.com/v1.0/directoryObjects/getByIds", lContent)
      lGetResult.Wait()
      lStringResult = lGetResult.Result.Content.ReadAsStringAsync
      lStringResult.Wait()

      For Each lGroupJson As JToken In DirectCast(JsonConvert.DeserializeObject(lStringResult.Result).Property("value").Value, JArray)
        If Me.Directory.GetUserGroupQuery(lGroupJson.Value(Of String)("displayName")) IsNot Nothing Then
          lResult.Add(New UserGroup)
          With lResult.Last
            .Name = lGroupJson.Value(Of String)("displayName")
            .UserDirectory = Me.Directory
            .UserDirectoryId = lGroupJson.Value(Of String)("id")
          End With
        End If
      Next

      GetUserGroups = lResult
    End Function
#End Region

#Region "Dispose"
    ''' <summary>
    ''' Releases the HttpClient created in the constructor.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Client.Dispose()

      GC.SuppressFinalize(Me)
    End Sub
#End Region
  End Class
#End Region

End Class
#End Region
End Namespace
