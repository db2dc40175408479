' Abstract field base that hands a title and its input components straight to Field.
Namespace Ui
MustInherit Class InputField
  Inherits Field

  Protected Sub New(ByVal pTitle As String,
                    ByVal ParamArray pFieldComponents() As Component)
    MyBase.New(pTitle, pFieldComponents)
  End Sub

End Class
End Namespace
