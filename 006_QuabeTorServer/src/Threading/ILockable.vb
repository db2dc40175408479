Namespace Threading
''' <summary>
''' Every Lock must be matched by Unlock, in a Finally block, or other threads waiting in Lock stay
''' blocked.
''' </summary>
Friend Interface ILockable

#Region "Functions"

  Function CreateLock() As Lock

  ''' <summary>
  ''' Locks the instance using the current thread. If the instance is locked, then the current or other thread will wait.
  ''' </summary>
  ''' <remarks></remarks>
  Sub Lock()

  ''' <summary>
  ''' Unlocks the instance out of the context of the current thread. If the instance is not locked, it will reurn immediately.
  ''' </summary>
  ''' <remarks></remarks>
  Sub Unlock()

#End Region

End Interface
End Namespace
