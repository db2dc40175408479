' Holds a Windows account parsed from a CONTEXT\name or name@CONTEXT string, together with its
' password, and checks it against the operating system through LogonUser. The constructor splits
' the name and decides whether the context is the local machine or a domain. For local accounts it
' leaves Domain empty, and the logon calls and GetFullName all depend on that. Group checks go
' through GetIdentity, which logs on once and caches the resulting WindowsIdentity for later
' calls.
#Region "Imports"

Imports System.Security.Principal

#End Region

Namespace Platform.Windows

  Friend Class WindowsAccount
    ''' <summary>
    ''' Represents a windows account.
    ''' </summary>

#Region "Declarations - Properties"
    Friend ReadOnly Property Name As String = String.Empty
    Friend ReadOnly Property Domain As String = String.Empty
    ''' <summary>
    ''' True only when the constructor stored a context other than "." or this computer's name,
    ''' because Domain stays empty for local accounts.
    ''' </summary>
    Friend ReadOnly Property IsDomainAccount As Boolean
      Get
        If Me.Domain = String.Empty Then
          Return False
        Else
          Return True
        End If
      End Get
    End Property

    Friend ReadOnly Property Context As String = String.Empty
    Friend ReadOnly Property Password As String = String.Empty
    ''' <summary>
    ''' Filled lazily by GetIdentity and reused afterwards, so after one successful logon no further
    ''' logon is made for this instance.
    ''' </summary>
    Private Property Identity As WindowsIdentity = Nothing
    Private Property Principal As WindowsPrincipal = Nothing
    Private Declare Function CloseHandle Lib "kernel32" (hObject As IntPtr) As Boolean
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new WindowsAccount instance.
    ''' </summary>
    Friend Sub New(pFullName As String, pPassword As String)
      Dim lName As String = String.Empty
      Dim lDomainOrMachineName As String = String.Empty

      ' Validation runs first, so the splits below yield exactly two non-empty parts for at least
      ' one separator.
      If Not WindowsAccount.ValidateName(pFullName) Then Throw New System.Exception("The account name must be in CONTEXT\accountname or accountname@CONTEXT format.")
      If pFullName.Contains("\") Then
        lName = pFullName.Split("\"c).Last
        lDomainOrMachineName = pFullName.Split("\"c).First
      End If
      ' If the value holds both separators, this block runs last and wins: a\b@c gives Name a\b
      ' and context c.
      If pFullName.Contains("@") Then
        lName = pFullName.Split("@"c).First
        lDomainOrMachineName = pFullName.Split("@"c).Last
      End If

      Me.Name = lName
      ' The comparison ignores case. Both .\svc and MYPC\svc on a computer named MYPC give Context
      ' set to the computer's name and an empty Domain, while CORP\svc gives both Context and
      ' Domain CORP.
      If lDomainOrMachineName = "." OrElse lDomainOrMachineName.ToLower = My.Computer.Name.ToLower Then
        Me.Context = My.Computer.Name
      Else
        Me.Context = lDomainOrMachineName
        Me.Domain = lDomainOrMachineName
      End If
      Me.Password = pPassword
    End Sub

    ''' <summary>
    ''' Passes only if splitting on \ or on @ gives exactly two non-empty parts: CORP\svc and
    ''' svc@CORP pass, while \svc, svc@ and a\b\c fail.
    ''' </summary>
    Friend Shared Function ValidateName(pFullName As String) As Boolean
      Dim lSplit As String()

      If pFullName.Contains("\") Then
        lSplit = pFullName.Split("\"c)
        If lSplit.Count = 2 AndAlso lSplit.First.Length > 0 AndAlso lSplit.Last.Length > 0 Then Return True
      End If
      If pFullName.Contains("@") Then
        lSplit = pFullName.Split("@"c)
        If lSplit.Count = 2 AndAlso lSplit.First.Length > 0 AndAlso lSplit.Last.Length > 0 Then Return True
      End If

      Return False
    End Function

#End Region

#Region "Methods"
    Friend Function ValidateCredentials() As Boolean
      ' A network logon only checks the credentials, and the returned token is closed at once.
      Dim lHandle As IntPtr
      ' LogonUser returns nonzero on success, and any token it hands back is closed before
      ' returning, since only the outcome matters here.
      Dim lResult As Boolean = Win32Supporter.LogonUser(Me.Name, Me.Domain, Me.Password, Win32Supporter.LogonType.LOGON32_LOGON_NETWORK, Win32Supporter.LogonProvider.LOGON32_PROVIDER_DEFAULT, lHandle) <> 0
      If lHandle <> IntPtr.Zero Then CloseHandle(lHandle)
      Return lResult
    End Function

    Friend Overloads Function GetFullName() As String
      ' Example: .\svc becomes MYPC\svc on a computer named MYPC, while svc@CORP becomes CORP\svc.
      Return If(Me.Domain = String.Empty, My.Computer.Name & "\" & Me.Name, Me.Domain & "\" & Me.Name)
    End Function

    Friend Overloads Shared Function GetFullName(pAccountName As String) As String
      ' A temporary account with an empty password is enough because only the parsed name parts
      ' are used; an invalid name throws from the constructor.
      Return New WindowsAccount(pAccountName, String.Empty).GetFullName
    End Function

    Friend Function IsLocalAdministrator() As Boolean
      ' Any exception, including the failed-logon exception thrown by GetIdentity, ends in False,
      ' so a wrong password reads the same as a non-administrator.
      Try
        For Each lIdentity In Me.GetIdentity.Groups
          ' Each group SID of the logged-on token is compared as text against one fixed SID
          ' string.
          If lIdentity.Value = "S-1-5-32-544" Then Return True
        Next

        Return False
      Catch lException As System.Exception
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Returns a value indicating whether the account has the log on as a service.
    ''' </summary>
    ''' <returns>A value indicating whether the account has the log on as a service.</returns>
    Friend Function HasLogonAsServiceRight() As Boolean
      Dim lHandle As IntPtr

      Try
        ' A service-type logon succeeds only when the credentials are valid and the account may
        ' log on as a service, so a wrong password also yields False.
        If Win32Supporter.LogonUser(Me.Name, Me.Domain, Me.Password, Win32Supporter.LogonType.LOGON32_LOGON_SERVICE, Win32Supporter.LogonProvider.LOGON32_PROVIDER_DEFAULT, lHandle) = 0 Then
          Return False
        Else
          CloseHandle(lHandle)
          Return True
        End If
      Catch lException As System.Exception
        Return False
      End Try
    End Function

    Private Function GetIdentity() As WindowsIdentity
      Dim lHandle As New IntPtr

      If Me.Identity Is Nothing Then
        ' The message carries the last Win32 error code left by the failed LogonUser call.
        If Win32Supporter.LogonUser(Me.Name, Me.Domain, Me.Password, Win32Supporter.LogonType.LOGON32_LOGON_NETWORK, Win32Supporter.LogonProvider.LOGON32_PROVIDER_DEFAULT, lHandle) = 0 Then Throw New System.Exception("Logon of windows account '" & Me.GetFullName & "' failed with code " & Win32Supporter.GetLastErrorCode.ToString & ".")
        Try
          ' Closing the token in Finally right after building the identity works because
          ' WindowsIdentity holds its own duplicate of the token.
          Me.Identity = New WindowsIdentity(lHandle)
        Finally
          CloseHandle(lHandle)
        End Try
      End If

      Return Me.Identity
    End Function

    Private Function GetPrincipal() As WindowsPrincipal
      If Me.Principal Is Nothing Then Me.Principal = New WindowsPrincipal(Me.GetIdentity)
      Return Me.Principal
    End Function

#End Region

  End Class

End Namespace
