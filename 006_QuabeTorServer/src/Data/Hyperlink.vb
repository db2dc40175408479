' Pairs a URL with optional link text. EffectiveText falls back to the URL when the text is empty
' or Nothing.
Namespace Data

  Friend Class Hyperlink

    Friend Property Url As String = String.Empty
    Friend Property Text As String = String.Empty
    Friend ReadOnly Property EffectiveText As String
      Get
        If Me.Text = String.Empty Then Return Me.Url
        Return Me.Text
      End Get
    End Property

    Friend Sub New(ByVal pUrl As String, ByVal pText As String)
      Me.Url = pUrl
      Me.Text = pText
    End Sub

  End Class

End Namespace
