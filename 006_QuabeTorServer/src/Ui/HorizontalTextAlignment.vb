' Text alignment held in one Byte: Left is 0, Center 1, Right 2, Justified 3.
Namespace Ui
Friend Enum HorizontalTextAlignment As Byte

#Region "Values"

  Left

  Center

  Right

  Justified

#End Region

End Enum
End Namespace
