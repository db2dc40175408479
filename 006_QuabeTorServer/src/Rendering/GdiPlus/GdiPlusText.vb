' Holds text as an ordered list of lines, built by splitting a string on line breaks and parsing
' each piece with GdiPlusTextLine.Parse. GetClone copies each line through that line's own
' GetClone.
Namespace Rendering.GdiPlus

  Friend Class GdiPlusText

    Private _Lines As New List(Of GdiPlusTextLine)

    Friend ReadOnly Property Lines As List(Of GdiPlusTextLine)
      Get
        Return _Lines
      End Get
    End Property

    Friend Function GetClone() As GdiPlusText

      GetClone = New GdiPlusText

      For Each lLine As GdiPlusTextLine In Me.Lines
        GetClone.Lines.Add(lLine.GetClone)
      Next

    End Function

    ''' <summary>
    ''' Creates text building blocks from a text string.
    ''' </summary>
    ''' <param name="pText">The text to parse.</param>
    ''' <returns>The text split into lines.</returns>
    Friend Shared Function Parse(pText As String) As GdiPlusText

      Parse = New GdiPlusText
      ' Converting Environment.NewLine to "<br>" lets one loop split on both forms; matching
      ' ignores case, so "<BR>" splits too.
      Dim lCleanText As String = pText.Replace(Environment.NewLine, "<br>")
      Dim lCurrentIndex As Integer = 0
      Dim lLineBreakIndex As Integer = 0
      Dim lLine As String = String.Empty

      Do
        lLineBreakIndex = lCleanText.IndexOf("<br>", lCurrentIndex, StringComparison.OrdinalIgnoreCase)
        ' The last piece is always added, so empty input gives one empty line and a trailing
        ' "<br>" gives a final empty line.
        If lLineBreakIndex = -1 Then
          lLine = lCleanText.Substring(lCurrentIndex)
          Parse.Lines.Add(GdiPlusTextLine.Parse(lLine))
          Exit Do
        End If
        lLine = lCleanText.Substring(lCurrentIndex, lLineBreakIndex - lCurrentIndex)
        Parse.Lines.Add(GdiPlusTextLine.Parse(lLine))
        ' Skips the four characters of "<br>": for "a<br>b" the break is at 1, the next search
        ' starts at 5.
        lCurrentIndex = lLineBreakIndex + 4
      Loop

    End Function

    Friend Function ToPlainText() As String

      Dim lBuilder As New System.Text.StringBuilder

      ' Line texts are joined in order with nothing added between them.
      For Each lLine As GdiPlusTextLine In Me.Lines
        lBuilder.Append(lLine.ToPlainText)
      Next

      Return lBuilder.ToString

    End Function

  End Class

End Namespace
