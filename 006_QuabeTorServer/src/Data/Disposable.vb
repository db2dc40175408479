Namespace Data

  ''' <summary>
  ''' Base for types that override OnDispose. Dispose runs OnDispose at most once and swallows any
  ''' exception it throws.
  ''' </summary>
  Friend Class Disposable : Implements IDisposable

    Private Property HasBeenDisposed As Boolean = False

    Friend Sub Dispose() Implements IDisposable.Dispose
      If Not Me.HasBeenDisposed Then
        Me.HasBeenDisposed = True
        Try
          'MSDN: "...Perform the actual object cleanup (inside the 'Dispose' depending on the boolean flag); When disposing==true, the method is called either directly or indirectly by user code."
          'This method is expected to be called by user code (in contrast to usual .NET design).
          OnDispose()
        Catch ex As Exception
          'Disposal must not throw exceptions.
        End Try
      End If
      ' This sits outside the flag check, so a repeated Dispose only repeats this call.
      GC.SuppressFinalize(Me)
    End Sub

    Friend Overridable Sub OnDispose()
    End Sub

  End Class

End Namespace
