' Finds service classes by reflection, creates them, and keeps per-service access tokens and
' per-thread request state. ServiceModel.Initialize scans the executing assembly and fills three
' shared caches, which CreateService, GetAttribute and GetAllAttributes then read, so it has to
' run before any of them. Each created service gets its Initialize call before it is returned.
' Calling ProcessRequest on a service fills the thread-static fields of ServiceRequestContext
' while GetResponse runs and clears them afterwards. Tokens are random 32-character strings kept
' in each service's concurrent list.
Imports System.Reflection

Namespace Services

  ''' <summary>
  ''' Because Inherited is True, GetCustomAttribute also finds this attribute on a non-abstract
  ''' subclass of a marked service, so Initialize registers that subclass with its base's attribute.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
  Public Class ServiceAttribute
    Inherits Attribute

    Friend ReadOnly Property DisplayName As String = String.Empty

    Friend ReadOnly Property IsBuiltIn As Boolean = False

    Friend ReadOnly Property SaasAdminOnly As Boolean = False

    ''' <summary>
    ''' Both constructors overwrite this value. When they are called with no trailing arguments, the
    ''' ParamArray yields an empty array rather than Nothing.
    ''' </summary>
    Friend ReadOnly Property SupportedAuthenticationMethods As Http.HttpAuthenticationMethod() = Nothing

    Public Sub New(pDisplayName As String, pIsBuiltIn As Boolean, ParamArray pSupportedAuthenticationMethods As Http.HttpAuthenticationMethod())
      MyBase.New

      DisplayName = pDisplayName
      IsBuiltIn = pIsBuiltIn
      SupportedAuthenticationMethods = pSupportedAuthenticationMethods
    End Sub

    ''' <summary>
    ''' The first overload leaves SaasAdminOnly at False; this overload is the only way to set it.
    ''' </summary>
    Public Sub New(pDisplayName As String, pIsBuiltIn As Boolean, pSaasAdminOnly As Boolean, ParamArray pSupportedAuthenticationMethods As Http.HttpAuthenticationMethod())
      MyBase.New

      DisplayName = pDisplayName
      IsBuiltIn = pIsBuiltIn
      SaasAdminOnly = pSaasAdminOnly
      SupportedAuthenticationMethods = pSupportedAuthenticationMethods
    End Sub

  End Class

  Friend Class ServiceModel

    Private Shared ReadOnly Property CachedServiceTypes As New List(Of Type)

    Private Shared ReadOnly Property CachedServiceTypesByName As New Dictionary(Of String, Type)

    Private Shared ReadOnly Property CachedServiceAttributesByType As New Dictionary(Of Type, ServiceAttribute)

    ''' <summary>
    ''' Dictionary.Add throws on a duplicate key. Two registered types with the same simple Name in
    ''' different namespaces, or a second call to this method, raise an ArgumentException partway
    ''' through the scan.
    ''' </summary>
    Friend Shared Sub Initialize()
      Dim lAttribute As ServiceAttribute = Nothing

      For Each lType In Assembly.GetExecutingAssembly.GetTypes
        ' Non-abstract Service subclasses that carry no ServiceAttribute are skipped, so
        ' CreateService(String) cannot reach them.
        If lType.IsAbstract = False AndAlso GetType(Service).IsAssignableFrom(lType) Then
          lAttribute = lType.GetCustomAttribute(Of ServiceAttribute)()
          If lAttribute IsNot Nothing Then
            CachedServiceTypes.Add(lType)
            CachedServiceTypesByName.Add(lType.Name, lType)
            CachedServiceAttributesByType.Add(lType, lAttribute)
          End If
        End If
      Next
    End Sub

    ''' <param name="pType"></param>
    Friend Shared Function CreateService(pType As Type) As Service
      ' Non-public constructors are included because Service's own constructor is Protected. The
      ' first constructor without parameters is used; if there is none, the method returns Nothing
      ' and no Initialize call happens.
      For Each lConstructor In pType.GetConstructors(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
        If lConstructor.GetParameters.Count = 0 Then
          ' This overload does not check the registration caches, so any type can be passed in. A
          ' type that does not derive from Service fails this cast.
          Dim lService As Service = CType(lConstructor.Invoke(New Object() {}), Service)
          lService.Initialize()
          Return lService
        End If
      Next

      Return Nothing
    End Function

    ''' <param name="pTypeName"></param>
    Friend Shared Function CreateService(pTypeName As String) As Service
      ' The lookup uses the default string comparer, so the name must match the type's simple Name
      ' exactly, including case.
      If CachedServiceTypesByName.ContainsKey(pTypeName) = False Then Throw New Exception("A service type '" & pTypeName & "' does not exist.")

      Return CreateService(CachedServiceTypesByName(pTypeName))
    End Function

    Friend Shared Function GetAttribute(pType As Type) As ServiceAttribute
      ' The indexer throws KeyNotFoundException for a type that Initialize did not register; the
      ' name overload below fails the same way for an unknown name.
      Return CachedServiceAttributesByType(pType)
    End Function

    Friend Shared Function GetAttribute(pTypeName As String) As ServiceAttribute
      Return GetAttribute(CachedServiceTypesByName(pTypeName))
    End Function

    ''' <summary>
    ''' The order follows CachedServiceTypes, which is the order GetTypes returned during
    ''' Initialize. A new list is built on each call, so callers can change it freely.
    ''' </summary>
    Friend Shared Function GetAllAttributes() As IEnumerable(Of KeyValuePair(Of ServiceAttribute, Type))
      Dim lResult As New List(Of KeyValuePair(Of ServiceAttribute, Type))

      For Each lType In CachedServiceTypes
        lResult.Add(New KeyValuePair(Of ServiceAttribute, Type)(GetAttribute(lType), lType))
      Next

      Return lResult
    End Function

  End Class

  Friend Class ServiceToken

    ''' <summary>
    ''' This initializer gives a new token 60 minutes of life from the moment it is constructed.
    ''' </summary>
    Private m_ExpirationDateTimeUtc As Date = Date.UtcNow.AddMinutes(60)

    Friend ReadOnly Property User As Persistency.Entities.User = Nothing

    Friend Property ExpirationDateTimeUtc As Date
      Get
        Return m_ExpirationDateTimeUtc
      End Get
      Private Set(value As Date)
        m_ExpirationDateTimeUtc = value
      End Set
    End Property

    Friend ReadOnly Property Value As String = String.Empty

    Friend Sub New(pUser As Persistency.Entities.User)
      MyBase.New

      Me.User = pUser
      Me.Value = Cryptography.CryptographySupporter.CreateRandomAlphaNumericString(32)
    End Sub

    Friend Sub ExtendExpiration()
      ' Each extension sets the expiry to 60 minutes after the current time. A token created at t
      ' expires at t+60 minutes. After a lookup at time u it expires at u+60 minutes.
      ExpirationDateTimeUtc = Date.UtcNow.AddMinutes(60)
    End Sub

  End Class

  Friend MustInherit Class Service

    Private ReadOnly Property ServiceTokens As New Collections.ConcurrentList(Of ServiceToken)

    Protected Sub New()
      MyBase.New
    End Sub

    Friend Overridable Sub Initialize()
    End Sub

    Friend Sub UpdateServiceTokens()
      ' ToList takes a snapshot, so removing expired tokens does not change the collection being
      ' enumerated.
      Using ServiceTokens.CreateLock
        For Each lToken In ServiceTokens.ToList()
          If lToken.ExpirationDateTimeUtc < Date.UtcNow Then ServiceTokens.Remove(lToken)
        Next
      End Using
    End Sub

    Friend Sub AddServiceToken(pToken As ServiceToken)
      Using ServiceTokens.CreateLock
        ServiceTokens.Add(pToken)
      End Using
    End Sub

    ''' <summary>
    ''' The search is linear over all tokens. It does not compare the expiry, so a token that is
    ''' past its time but not yet swept by UpdateServiceTokens is still returned and gets 60 fresh
    ''' minutes.
    ''' </summary>
    Friend Function GetServiceToken(pValue As String) As ServiceToken
      Using ServiceTokens.CreateLock
        For Each lToken In ServiceTokens
          If lToken.Value = pValue Then
            lToken.ExtendExpiration()
            Return lToken
          End If
        Next
        Return Nothing
      End Using
    End Function

    Friend Function ProcessRequest(pRequest As Http.HttpRequest) As Http.HttpResponse
      ' The Using block makes Dispose clear the context even if GetResponse throws, so later work
      ' on the same thread does not see this request's user or parameters.
      Using lContext = New ServiceRequestContext(Me, pRequest.Url, pRequest.Parameters, pRequest.User)
        Return GetResponse(pRequest)
      End Using
    End Function

    Friend MustOverride ReadOnly Property AllowsCors As Boolean

    Friend MustOverride Function PerformAuthorization(pUser As Persistency.Entities.User) As Boolean

    Friend MustOverride Function GetResponse(pRequest As Http.HttpRequest) As Http.HttpResponse

  End Class

  Friend Class ServiceRequestContext
    Implements IDisposable

    ''' <summary>
    ''' ThreadStatic gives each thread its own copy. Concurrent requests on different threads
    ''' therefore keep separate contexts, and code in GetResponse can read them without passing them
    ''' along.
    ''' </summary>
    <ThreadStatic>
    Private Shared m_Service As Service = Nothing

    Friend Shared Property Service As Service
      Get
        Return m_Service
      End Get
      Set(value As Service)
        m_Service = value
      End Set
    End Property

    <ThreadStatic>
    Private Shared m_Url As Data.Url = Nothing

    Friend Shared Property Url As Data.Url
      Get
        Return m_Url
      End Get
      Private Set(value As Data.Url)
        m_Url = value
      End Set
    End Property

    <ThreadStatic>
    Private Shared m_Parameters As Dictionary(Of String, String) = Nothing

    Friend Shared Property Parameters As Dictionary(Of String, String)
      Get
        Return m_Parameters
      End Get
      Private Set(value As Dictionary(Of String, String))
        m_Parameters = value
      End Set
    End Property

    <ThreadStatic>
    Private Shared m_User As Persistency.Entities.User = Nothing

    Friend Shared Property User As Persistency.Entities.User
      Get
        Return m_User
      End Get
      Private Set(value As Persistency.Entities.User)
        m_User = value
      End Set
    End Property

    <ThreadStatic>
    Private Shared m_LanguageDictionary As Localization.LanguageDictionary = Nothing

    Friend Shared Property LanguageDictionary As Localization.LanguageDictionary
      Get
        Return m_LanguageDictionary
      End Get
      Private Set(value As Localization.LanguageDictionary)
        m_LanguageDictionary = value
      End Set
    End Property

    Friend Sub New(pService As Service, pUrl As Data.Url, pParameters As Dictionary(Of String, String), pUser As Persistency.Entities.User)
      MyBase.New
      CreateContext(pService, pUrl, pParameters, pUser)
    End Sub

    ''' <summary>
    ''' Setting all values through the shared setters is what makes them visible to code running
    ''' later on the same thread.
    ''' </summary>
    Protected Shared Sub CreateContext(pService As Service, pUrl As Data.Url, pParameters As Dictionary(Of String, String), pUser As Persistency.Entities.User)
      Service = pService
      Url = pUrl
      Parameters = pParameters
      User = pUser

      If pUser IsNot Nothing Then
        ' A request with a user uses that user's Language. One without a user falls back to the
        ' "en" dictionary, so LanguageDictionary is filled in either case.
        LanguageDictionary = Runtime.RuntimeContext.GetLanguageDictionary(User.Language)
      Else
        LanguageDictionary = Runtime.RuntimeContext.GetLanguageDictionary("en")
      End If
    End Sub

    ''' <summary>
    ''' Setting everything back to Nothing means a thread reused for another request starts with no
    ''' leftover state.
    ''' </summary>
    Protected Shared Sub DestroyContext()
      Service = Nothing
      Url = Nothing
      Parameters = Nothing
      User = Nothing
      LanguageDictionary = Nothing
    End Sub

    Protected Overridable Sub Dispose() Implements IDisposable.Dispose
      DestroyContext()
    End Sub

  End Class

End Namespace
