' Creates threads and remembers which thread created each one, so a thread's creator can be looked
' up later. Both CreateThread overloads first prune the shared map, then register the new, still
' unstarted thread against the calling thread. GetParentThread only reads that map.
Namespace Threading

  Friend Class ThreadSupporter

#Region "Methods"

#Region "Methods - Friend"

    ''' <summary>
    ''' Keyed by the created thread; the value is the thread that called CreateThread.
    ''' </summary>
    Private Shared ReadOnly Property ParentThreadsByThread As New QuabeTor.Server.Collections.ConcurrentDictionary(Of System.Threading.Thread, System.Threading.Thread)

    Friend Shared Function CreateThread(pStart As System.Threading.ThreadStart) As System.Threading.Thread

      Dim lThread As System.Threading.Thread = Nothing

      CleanHierarchy()

      lThread = New System.Threading.Thread(pStart)

      ParentThreadsByThread.Add(lThread, System.Threading.Thread.CurrentThread)

      Return lThread

    End Function

    Friend Shared Function CreateThread(pStart As System.Threading.ParameterizedThreadStart) As System.Threading.Thread

      Dim lThread As System.Threading.Thread = Nothing

      CleanHierarchy()

      lThread = New System.Threading.Thread(pStart)

      ParentThreadsByThread.Add(lThread, System.Threading.Thread.CurrentThread)

      Return lThread

    End Function

    Private Shared Sub CleanHierarchy()

      ' The map's lock is held so that enumeration and removal are not disturbed by other threads.
      Using lLock = ParentThreadsByThread.CreateLock

        For Each lEntry In ParentThreadsByThread

          ' An entry is dropped once its thread has run and ended, or once its creator has ended.
          ' Threads created but not yet started are kept, so their creator can still be found
          ' before Start.
          If (lEntry.Key.IsAlive = False AndAlso (lEntry.Key.ThreadState And System.Threading.ThreadState.Unstarted) = 0) OrElse lEntry.Value.IsAlive = False Then

            ParentThreadsByThread.Remove(lEntry.Key)

          End If

        Next

      End Using

    End Sub

    Friend Shared Function GetParentThread(pThread As System.Threading.Thread) As System.Threading.Thread

      Dim lParentThread As System.Threading.Thread = Nothing

      ' Returns Nothing for threads not made through CreateThread, and for those whose entry has
      ' already been pruned.
      If ParentThreadsByThread.TryGetValue(pThread, lParentThread) = False Then

        Return Nothing

      End If

      Return lParentThread

    End Function

#End Region

#End Region

  End Class

End Namespace
