Imports System.Runtime.InteropServices
Imports System.Text

Class NativeMethods
    ''' <summary>
    ''' This returns non-zero on success. SetLastError lets the caller read the Win32 error through
    ''' Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="LogonUser", SetLastError:=True)>
    Friend Shared Function LogonUser(userName As String, domain As String, password As String, type As LogonType, provider As LogonProvider, ByRef token As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' sidLength and domainNameLength are in/out buffer sizes. On return they hold the sizes that
    ''' were needed.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="LookupAccountName", CharSet:=CharSet.Auto, SetLastError:=True)>
    Friend Shared Function LookupAccountName(systemName As String, accountName As String, sid As Byte(), ByRef sidLength As Integer, domainName As StringBuilder, ByRef domainNameLength As Integer, ByRef sidUse As SidNameUse) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Friend Shared Function CloseHandle(handle As IntPtr) As Boolean
    End Function

    Friend Enum SidNameUse As Integer
        SidTypeUser = 1
    End Enum

    ''' <summary>
    ''' These values match the Win32 LOGON32_LOGON constants.
    ''' </summary>
    Friend Enum LogonType As Integer
        Interactive = 2
        Network = 3
        Batch = 4
        Service = 5
    End Enum

    Friend Enum LogonProvider As Integer
        [Default] = 0
        WinNT40 = 1
        WinNT50 = 2
        WinNT51 = 3
    End Enum
End Class
