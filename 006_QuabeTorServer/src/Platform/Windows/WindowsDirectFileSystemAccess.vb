#Region "Imports"

#End Region

Namespace Platform.Windows

  ''' <summary>
  ''' Allows direct access to Windows File System.
  ''' </summary>
  ''' <remarks>
  ''' Wow64 emulation is disabled.
  ''' See http://msdn.microsoft.com/en-us/library/aa365743(v=vs.85).aspx for more information.
  ''' </remarks>
  Public Class WindowsDirectFileSystemAccess
    Implements IDisposable

#Region "Declarations - Properties"
    Private ReadOnly Property PreviousValue As IntPtr = IntPtr.Zero
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new DirectFileSystemAccess instance.
    ''' </summary>
    Public Sub New()
      ' Redirection is switched off for the calling thread only. The old value returned here must
      ' be handed back on revert, so Dispose must run on the same thread.
      Dim lValue As IntPtr = Me.PreviousValue

      ' Only Windows has the file system redirection (and the kernel32 entry point).
      If System.IO.Path.DirectorySeparatorChar <> "\"c Then Return
      Win32Supporter.Wow64DisableWow64FsRedirection(lValue)
      Me.PreviousValue = lValue
    End Sub

    ''' <summary>
    ''' Releases resources.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
      ' Restores the redirection state saved in the constructor.
      If System.IO.Path.DirectorySeparatorChar <> "\"c Then Return
      Win32Supporter.Wow64RevertWow64FsRedirection(Me.PreviousValue)
    End Sub
#End Region

  End Class

End Namespace
