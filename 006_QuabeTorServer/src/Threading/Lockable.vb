' Provides an exclusive, re-entrant lock built on a reader-writer lock. Only its write mode is
' ever entered. CreateLock hands out a Lock object that holds it until disposed.
Namespace Threading

  Friend Class Lockable
    Implements ILockable

    ''' <summary>
    ''' Because recursion is supported, the owning thread may enter again, as long as every entry is
    ''' matched by an exit.
    ''' </summary>
    Private ReadOnly Property ReaderWriterLock As New System.Threading.ReaderWriterLockSlim(System.Threading.LockRecursionPolicy.SupportsRecursion)

    Friend Function CreateLock() As Lock
      Return New Lock(Me)
    End Function

    Private Function CreateLockInt() As Lock Implements ILockable.CreateLock

      Return CreateLock()

    End Function

    Private Sub Lock() Implements ILockable.Lock
      ReaderWriterLock.EnterWriteLock()
    End Sub

    Private Sub Unlock() Implements ILockable.Unlock
      ReaderWriterLock.ExitWriteLock()
    End Sub

  End Class

End Namespace
