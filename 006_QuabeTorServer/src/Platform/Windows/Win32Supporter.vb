' Declares P/Invoke signatures for Win32 logon, account lookup, WOW64 file-system redirection,
' default-printer, window-enumeration and timing functions, and adds a few managed helpers on top
' of them. GetProcessWindows visits every thread of a process and collects the windows each owns
' through EnumThreadWindows. GetPreciseDateTime and GetLastErrorCode wrap kernel results in .NET
' types. Declarations marked SetLastError True let GetLastErrorCode read the error of the latest
' such call on the same thread.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Text

#End Region

Namespace Platform.Windows

  ''' <summary>
  ''' Enables basic interaction with windows by means of the WIN32 API.
  ''' </summary>
  Friend Class Win32Supporter

#Region "Delegates"
    ''' <summary>
    ''' Callback shapes for the enumeration functions; returning True asks Windows to keep
    ''' enumerating.
    ''' </summary>
    Friend Delegate Function EnumWindowsProc(pHandle As IntPtr, lParameter As IntPtr) As Boolean
    Friend Delegate Function EnumThreadDelegate(pHandle As IntPtr, lParameter As IntPtr) As Boolean
#End Region

#Region "Enums"
    ''' <summary>
    ''' Values are the LOGON32 logon type constants expected by LogonUser.
    ''' </summary>
    Friend Enum LogonType As Integer
      LOGON32_LOGON_INTERACTIVE = 2
      LOGON32_LOGON_NETWORK = 3
      LOGON32_LOGON_BATCH = 4
      LOGON32_LOGON_SERVICE = 5
    End Enum

    Friend Enum LogonProvider As Integer
      LOGON32_PROVIDER_DEFAULT = 0
      LOGON32_PROVIDER_WINNT35 = 1
      LOGON32_PROVIDER_WINNT40 = 2
      LOGON32_PROVIDER_WINNT50 = 3
    End Enum

    ''' <summary>
    ''' Passed ByRef to LookupAccountName, which overwrites it with the actual type of the account
    ''' found.
    ''' </summary>
    Friend Enum SidNameUse As Integer
      SID_TYPE_USER = 1
    End Enum
#End Region

#Region "Methods - GENERAL"
    ''' <summary>
    ''' Returns nonzero on success and writes the logon token handle into pToken.
    ''' </summary>
    <DllImport("advapi32.dll", SetLastError:=True)>
    Friend Shared Function LogonUser(pUsername As String, pDomain As String, pPassword As String, pLogonType As LogonType, pLogonProvider As LogonProvider, ByRef pToken As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' When the buffers are too small, the call writes the required sizes into pSidLength and
    ''' pDomainNameLength. WindowsSupporter.GetWindowsAccountSid relies on this by calling it twice.
    ''' </summary>
    <DllImport("advapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Friend Shared Function LookupAccountName(pSystemName As String, pAccountName As String, pSid As Byte(), ByRef pSidLength As Integer, pDomainName As StringBuilder, ByRef pDomainNameLength As Integer, ByRef pUse As SidNameUse) As Boolean
    End Function

    ''' <summary>
    ''' The value written to pOldValue must be handed back to Wow64RevertWow64FsRedirection on the
    ''' same thread.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("kernel32.dll", EntryPoint:="Wow64DisableWow64FsRedirection")> _
    Public Shared Function Wow64DisableWow64FsRedirection(ByRef pOldValue As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("kernel32.dll", EntryPoint:="Wow64RevertWow64FsRedirection")> _
    Public Shared Function Wow64RevertWow64FsRedirection(pOldValue As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' No CharSet is given, so the string is marshalled as ANSI, matching the explicit "A" entry
    ''' point.
    ''' </summary>
    <DllImport("winspool.drv", SetLastError:=True)>
    Friend Shared Function SetDefaultPrinterA(pPrinterName As String) As Boolean
    End Function

#End Region

#Region "Methods - VIEW"
    ''' <summary>
    ''' The returned length excludes the terminating null, which is why Win32Window.GetTitle adds
    ''' one.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Friend Shared Function GetWindowTextLength(pHandle As IntPtr) As Integer
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Friend Shared Function GetWindowText(pHandle As IntPtr, pString As StringBuilder, pMaxCount As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Friend Shared Function EnumThreadWindows(pThreadId As Integer, pEnumFunction As EnumThreadDelegate, lParameter As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Handle and parameter are declared as Integer, so callers convert their IntPtr values with
    ''' CInt.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Friend Shared Function EnumChildWindows(pHandle As Integer, pEnumFunction As EnumWindowsProc, lParameter As Integer) As Boolean
    End Function

    Friend Shared Function GetProcessWindows(pProcessId As Integer) As IEnumerable(Of Win32Window)
      Dim lChildren As New List(Of Win32Window)

      ' Enumerating ProcessThreadCollection yields Object, hence the CType to ProcessThread below.
      For Each lThread In Process.GetProcessById(pProcessId).Threads
        ' The lambda appends each handle and returns True, so all windows of the thread are
        ' collected before the call returns.
        Win32Supporter.EnumThreadWindows(CType(lThread, System.Diagnostics.ProcessThread).Id, Function(pHandle As IntPtr, lParameter As IntPtr)
                                                                                                 lChildren.Add(New Win32Window(pHandle))
                                                                                                 Return True
                                                                                               End Function, IntPtr.Zero)
      Next

      Return lChildren
    End Function
#End Region

#Region "Methods - SUPPORT"
    ''' <summary>
    ''' Writes the current UTC time as 100-nanosecond intervals since 1601 into pFileTime.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Sub GetSystemTimePreciseAsFileTime(ByRef pFileTime As Int64)
    End Sub

    <DllImport("Kernel32")>
    Friend Shared Function GetCurrentThreadId() As Integer
    End Function

    ''' <summary>
    ''' Meaningful only right after a call declared with SetLastError True.
    ''' </summary>
    Friend Shared Function GetLastErrorCode() As Integer
      Return System.Runtime.InteropServices.Marshal.GetLastWin32Error
    End Function

    Friend Shared Function GetPreciseDateTime() As DateTime
      Dim lFileTime As Int64

      Win32Supporter.GetSystemTimePreciseAsFileTime(lFileTime)

      ' FromFileTimeUtc produces a DateTime of Kind Utc.
      Return DateTime.FromFileTimeUtc(lFileTime)
    End Function
#End Region

  End Class

End Namespace
