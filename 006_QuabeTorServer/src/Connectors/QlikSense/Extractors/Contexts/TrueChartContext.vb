' Runs browser content extraction under one process-wide write lock, so only one thread extracts
' at a time. When the browser already has the hico_tc_session cookie, the lock is released before
' the content is fetched.
Imports System.Threading
Imports QuabeTor.Server.Web

Namespace Connectors.QlikSense.Extractors.Contexts
  Friend Class TrueChartContext
    Private Shared ReadOnly Property Lock As New ReaderWriterLockSlim
    Private Shared Sub LockContext()
      Lock.EnterWriteLock()
    End Sub
    ''' <summary>
    ''' Checking IsWriteLockHeld lets both the early release and the Finally block call this,
    ''' without exiting a lock the current thread no longer holds.
    ''' </summary>
    Private Shared Sub UnlockContext()
      If Lock.IsWriteLockHeld Then
        Lock.ExitWriteLock()
      End If
    End Sub

    Friend Shared Function ExtractWebBrowserContent(pWebBrowser As WebBrowser, pExtractionOptions As WebBrowserContentExtractionOptions, pExtractor As WebBrowserContentExtractor) As WebBrowserContent
      LockContext()
      Try
        If pWebBrowser.HasCookie("hico_tc_session") Then UnlockContext()
        Return pWebBrowser.GetContent(pExtractionOptions, pExtractor, Nothing)
      Finally
        UnlockContext()
      End Try
    End Function
  End Class
End Namespace
