' Holds one validation result, which is an image, the object the message refers to, and its text,
' all set through the constructor.
Namespace Data
Friend Class ValidationMessage
#Region "Properties"
  Friend Property Image As Image = Nothing
  Friend Property Target As Object = Nothing
  Friend Property Message As String = String.Empty
#End Region

#Region "Constructors"
  Friend Sub New(ByVal pImage As Image, ByVal pTarget As Object, ByVal pMessage As String)
    Me.Image = pImage
    Me.Target = pTarget
    Me.Message = pMessage
  End Sub
#End Region

End Class
End Namespace
