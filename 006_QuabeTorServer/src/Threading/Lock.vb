' Enters the given lockable's lock on construction and leaves it on Dispose, so a Using block
' holds the lock for exactly its body.
Namespace Threading

  Friend Class Lock
    Implements IDisposable

    Friend Sub New(ByVal pLockable As ILockable)

      Lockable = pLockable

      Lockable.Lock()

    End Sub

    Private ReadOnly Property Lockable As ILockable = Nothing

    Private Sub Dispose() Implements IDisposable.Dispose

      Lockable.Unlock()

    End Sub

  End Class

End Namespace
