' Performs Windows administration steps for the server. It sets service and COM application logon
' accounts by running bundled command-line tools and sc.exe, grants the service logon right,
' resolves account names to SIDs and down-level names, and maps the OS version to a WindowsVersion
' value. Account names, passwords and service names that go inside quoted command-line arguments
' pass through GetEscapedBatchFileParameter first. SetServiceLogonCredentials grants the logon
' right before it reconfigures the service, and both steps use the account's DOMAIN\name or
' COMPUTER\name form taken from WindowsAccount.
#Region "Imports"

Imports System.Security.Principal
Imports System.Text
Imports System.Text.RegularExpressions
Imports QuabeTor.Server.Tools
Imports System.Management

#End Region

Namespace Platform.Windows

  Friend Class WindowsSupporter

#Region "Methods - service"
    ''' <summary>
    ''' Sets the COM app identity.
    ''' </summary>
    ''' <param name="pAppId">The application id.</param>
    ''' <param name="pWindowsAccountName">The windows account name.</param>
    ''' <param name="pPassword">The password.</param>
    Friend Shared Sub SetDComAppIdentity(pAppId As String, pWindowsAccountName As String, pPassword As String)
      ' The account name and password are each escaped and wrapped in quotes, so spaces or quotes
      ' in them stay inside a single argument.
      ToolsSupporter.RunCommandlineTool(My.Resources.BaseResources.Tool_DComPermEx_exe, "-runas " & pAppId & " """ & WindowsSupporter.GetEscapedBatchFileParameter(pWindowsAccountName) & """ """ & WindowsSupporter.GetEscapedBatchFileParameter(pPassword) & """")
    End Sub
#End Region

#Region "Methods - windows"
    Friend Shared Function GetDownLevelWindowsAccountName(pAccountName As String) As String
      ' Going through the SID normalizes the name, because translating to NTAccount returns it in
      ' DOMAIN\name form whatever spelling the lookup accepted.
      Return WindowsSupporter.GetDownLevelWindowsAccountName(WindowsSupporter.GetWindowsAccountSid(pAccountName))
    End Function

    Friend Shared Function GetDownLevelWindowsAccountName(pSid As SecurityIdentifier) As String
      Return pSid.Translate(GetType(NTAccount)).Value
    End Function

    Friend Shared Function GetVersion() As WindowsVersion
      Dim lReturn As String = String.Empty
      Dim lVersion As Version = System.Environment.OSVersion.Version

      ' Only major and minor are compared, as text such as 6.1 or 10.0, so build numbers are
      ' ignored and any pair not listed below throws.
      lReturn = lVersion.Major.ToString & "." & lVersion.Minor.ToString
      lVersion = Nothing
      Select Case lReturn
        Case "5.0"
          Return WindowsVersion.Windows2000
        Case "5.1"
          Return WindowsVersion.WindowsXp
        Case "5.2"
          Return WindowsVersion.WindowsXp64EditionOrServer2003
        Case "6.0"
          Return WindowsVersion.WindowsVistaOrServer2008
        Case "6.1"
          Return WindowsVersion.Windows7OrServer2008R2
        Case "6.2"
          Return WindowsVersion.Windows8OrServer2012
        Case "6.3"
          Return WindowsVersion.Windows81OrServer2012R2
        Case "10.0"
          Return WindowsVersion.Windows10OrServer2016OrServer2019
        Case Else
          Throw New Exception("Windows version '" & lReturn & "' could not be identified.")
      End Select
    End Function
#End Region

#Region "Methods - service"
    Friend Shared Sub SetServiceLogonCredentials(pServiceName As String, pWindowsAccountName As String, pPassword As String)
      ' Constructing the account checks the name format and throws before any tool runs.
      Dim lAccount As New Platform.Windows.WindowsAccount(pWindowsAccountName, pPassword)

      ' The logon right is granted before sc.exe assigns the account to the service.
      Platform.Windows.WindowsSupporter.GrantServiceLogonRight(lAccount)
      ' sc.exe expects a space after each key=. The value type= own puts the service in its own
      ' process, and obj= takes the normalized full name from WindowsAccount.
      ToolsSupporter.RunCommandlineTool("sc.exe", "config """ & WindowsSupporter.GetEscapedBatchFileParameter(pServiceName) & """ type= own obj= """ & WindowsSupporter.GetEscapedBatchFileParameter(lAccount.GetFullName) & """ password= """ & WindowsSupporter.GetEscapedBatchFileParameter(pPassword) & """")
    End Sub
#End Region

#Region "Methods - process"

    Friend Shared Function GetCurrentWindowsIdentity() As WindowsIdentity
      Return WindowsIdentity.GetCurrent
    End Function

#End Region

#Region "Methods - SUPPORT"
    Friend Shared Function GetEscapedBatchFileParameter(pValue As String) As String
      ' Double quotes are escaped with a backslash: a"b becomes a\"b. Backslashes directly before
      ' a double quote or at the end of the value are doubled.
      Dim lValue As String = Regex.Replace(pValue, "(\\*)""", "$1$1\""")
      ' Trailing backslashes are doubled so the closing quote that callers append stays unescaped:
      ' C:\dir\ becomes C:\dir\\. In the first replace, a\"b becomes a\\\"b, which keeps the
      ' literal backslash and escapes the quote.
      Return Regex.Replace(lValue, "(\\+)$", "$1$1")
    End Function

    '''
    ''' ntrights.exe is part of the Windows 2000 Resource Kit Tools.
    ''' Microsoft doesn't supply the resource kit tools to me, instead endusers can download them on their own.
    ''' You can download them at:
    ''' http://microsoft.com/windows2000/techinfo/reskit/tools/default.asp
    ''' or from Microsoft download center
    ''' http://www.microsoft.com/downloads/details.aspx?FamilyID=9d467a69-57ff-4ae7-96ee-b18c4790cffd&displaylang=en
    ''' 
    Friend Shared Sub GrantServiceLogonRight(pAccount As WindowsAccount)
      ' The full name is escaped and quoted so it reaches the tool as the single value after -u.
      ToolsSupporter.RunCommandlineTool(My.Resources.BaseResources.Tool_ntrights_exe, "+r SeServiceLogonRight -u " & Chr(34) & WindowsSupporter.GetEscapedBatchFileParameter(pAccount.GetFullName) & Chr(34))
    End Sub

    Private Shared Function GetWindowsAccountSid(pAccountName As String) As SecurityIdentifier
      ' This initial buffer is replaced once the first lookup has reported the real size.
      Dim lSid As Byte() = New Byte(50) {}
      Dim lSidByteSize As UInteger = 0
      Dim lBaseName As New StringBuilder
      Dim lBaseNameSize As UInteger

      lBaseNameSize = CType(lBaseName.Capacity, UInteger)
      Dim lAccountName As String = pAccountName
      Try
        ' A leading .\ is expanded to the machine name before the lookup, so .\svc becomes
        ' MYPC\svc on a computer named MYPC.
        If lAccountName.StartsWith(".\") Then lAccountName = System.Environment.MachineName & "\" & pAccountName.Substring(2)
        ' With a zero SID size, this first call only reports the SID and domain-name buffer sizes
        ' the second call needs.
        Win32Supporter.LookupAccountName(Nothing, lAccountName, lSid, lSidByteSize, lBaseName, lBaseNameSize, Win32Supporter.SidNameUse.SID_TYPE_USER)
        ' The SID array is resized to exactly the reported length, and the base-name builder is
        ' grown to match before the second call fills both.
        lSid = New Byte(lSidByteSize - 1) {}
        lBaseName.EnsureCapacity(CInt(lBaseNameSize))
        Win32Supporter.LookupAccountName(Nothing, lAccountName, lSid, lSidByteSize, lBaseName, lBaseNameSize, Win32Supporter.SidNameUse.SID_TYPE_USER)

        Return New SecurityIdentifier(lSid, 0)
      Catch lException As Exception
        ' Any failure is rethrown with the account name as passed in, and the inner exception is
        ' not attached.
        Throw New Exception("The SID for account '" & pAccountName & "' could not be retrieved.")
      End Try
    End Function
#End Region

  End Class

End Namespace
