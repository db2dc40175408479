Namespace Interop
''' <summary>
''' Indicates, that a com method cannot be called because Ole has rejected it
''' </summary>
Friend Class ComCallRejectedException
  Inherits Exception

#Region "Constructors"
  ''' <summary>
  ''' Creates a new instance
  ''' </summary>
  Public Sub New()
    ' Carries no message; callers recognise it by its type alone.
    MyBase.New()
  End Sub
#End Region

End Class
End Namespace
