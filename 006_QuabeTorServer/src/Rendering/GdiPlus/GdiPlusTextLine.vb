' Turns one line of markup into runs of text that share one bold and italic state. Parse scans
' character by character and treats <b>, </b>, <i> and </i>, in any casing, as counter changes
' rather than text. It starts a new GdiPlusTextPortion whenever the style differs from the last
' one, so "a<b>bc</b>d" gives regular "a", bold "bc" and regular "d".
Namespace Rendering.GdiPlus

  Friend Class GdiPlusTextLine

    Private _Portions As New List(Of GdiPlusTextPortion)

    Friend ReadOnly Property Portions As List(Of GdiPlusTextPortion)
      Get
        Return _Portions
      End Get
    End Property

    Friend Function GetClone() As GdiPlusTextLine

      GetClone = New GdiPlusTextLine

      For Each lPortion As GdiPlusTextPortion In Me.Portions
        GetClone.Portions.Add(lPortion.GetClone)
      Next

    End Function

    Friend Shared Function Parse(pText As String) As GdiPlusTextLine

      Dim lCurrentIndex As Integer = 0
      Parse = New GdiPlusTextLine

      ' Counters rather than flags let tags nest: in "<b><b>x</b>y</b>" the y stays bold, and a
      ' stray closing tag pushes a count below zero, which reads as off.
      Dim lBoldCount As Integer = 0
      Dim lItalicCount As Integer = 0
      Dim lStrLen As Integer = 0

      Dim lText As New System.Text.StringBuilder(pText)

      If pText.ToLower.Contains("<br>") Then
        Throw New Exception("Parsing a text line that contains a line break ('<br>') is not supported.")
      End If

      Do

        lStrLen = pText.Length - lCurrentIndex

        If lStrLen = 0 Then Exit Do

        ' The length check keeps the three-character slice inside the text, because
        ' StringBuilder.ToString throws past the end.
        If lStrLen >= 3 Then
          If lText.ToString(lCurrentIndex, 3).ToLower = "<b>" Then
            lBoldCount = lBoldCount + 1
            lCurrentIndex = lCurrentIndex + 3
            Continue Do
          End If

          If lText.ToString(lCurrentIndex, 3).ToLower = "<i>" Then
            lItalicCount = lItalicCount + 1
            lCurrentIndex = lCurrentIndex + 3
            Continue Do
          End If
        End If

        If lStrLen >= 4 Then
          If lText.ToString(lCurrentIndex, 4).ToLower = "</b>" Then
            lBoldCount = lBoldCount - 1
            lCurrentIndex = lCurrentIndex + 4
            Continue Do
          End If

          If lText.ToString(lCurrentIndex, 4).ToLower = "</i>" Then
            lItalicCount = lItalicCount - 1
            lCurrentIndex = lCurrentIndex + 4
            Continue Do
          End If
        End If

        ' A portion is started only when none exists yet or when bold or italic differs from the
        ' last one.
        If Parse.Portions.Count = 0 OrElse Parse.Portions.Last.Bold <> (lBoldCount > 0) OrElse Parse.Portions.Last.Italic <> (lItalicCount > 0) Then
          Parse.Portions.Add(New GdiPlusTextPortion)
        End If

        With Parse.Portions.Last
          .Bold = lBoldCount > 0
          .Italic = lItalicCount > 0
          .Text = .Text & lText.ToString(lCurrentIndex, 1)
        End With

        lCurrentIndex = lCurrentIndex + 1

      Loop Until False

    End Function

    Friend Function ToPlainText() As String

      Dim lBuilder As New System.Text.StringBuilder

      For Each lPortion In Me.Portions
        lBuilder.Append(lPortion.Text)
      Next

      Return lBuilder.ToString

    End Function

  End Class

End Namespace
