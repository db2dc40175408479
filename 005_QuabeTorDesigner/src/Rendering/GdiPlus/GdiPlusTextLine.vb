Imports System.Text

Namespace Rendering.GdiPlus

	''' <summary>
	''' Represents a line of text, possibly involving several fonts within a single line, but not line breaks.
	''' </summary>
	Friend Class GdiPlusTextLine

		''' <summary>
		''' Gets the portions of this text line.
		''' </summary>
		Friend ReadOnly Property Portions As List(Of GdiPlusTextPortion) = New List(Of GdiPlusTextPortion)

		''' <summary>
		''' Gets a copy of this text line.
		''' </summary>
		Friend Function GetClone() As GdiPlusTextLine

			' Deep copy: each portion is cloned, so editing the clone's portions leaves this line
			' unchanged.
			Dim lClone As New GdiPlusTextLine
			For Each lPortion In Portions
				lClone.Portions.Add(lPortion.GetClone())
			Next

			Return lClone

		End Function

		''' <summary>
		''' Parses ONE line of text without line breaks, but possibly with basic formatting (bold and italic).
		''' </summary>
		''' <param name="pText">The text, possibly containing bold and/or italic markup.</param>
		''' <returns>The text line.</returns>
		Friend Shared Function Parse(pText As String) As GdiPlusTextLine

			' Tags nest by counting, so "a<b>b<b>c</b>d</b>e" yields "a" regular, "bcd" bold, "e"
			' regular. An unmatched closing tag drives a count below zero, which still reads as
			' not bold or not italic.
			Dim lIdx As Integer = 0
			Dim lTextLine As New GdiPlusTextLine
			Dim lBoldCount As Integer = 0
			Dim lItalicCount As Integer = 0
			Dim lCharCount As Integer = 0

			' Sanity check: No line breaks.
			If pText.ToLower.Contains("<br>") Then
				Throw New Exception("Parsing a text line that contains a line break ('<br>') is not supported.")
			End If

			' Parse!
			Do

				' Remaining char count
				lCharCount = pText.Length - lIdx

				' Reached EOV?
				If lCharCount = 0 Then
					' An empty text returns a line with no portions.
					Exit Do
				End If

				' Starting bold?
				If lCharCount >= 3 Then
					' Length is checked before Substring so a tag cut off at the end is kept as
					' literal text. Only these four tags are recognised; any other markup stays in
					' the text.
					If pText.Substring(lIdx, 3).ToLower = "<b>" Then
						lBoldCount += 1
						lIdx += 3
						Continue Do
					End If
				End If

				' Starting italic?
				If lCharCount >= 3 Then
					If pText.Substring(lIdx, 3).ToLower = "<i>" Then
						lItalicCount += 1
						lIdx += 3
						Continue Do
					End If
				End If

				' Ending bold?
				If lCharCount >= 4 Then
					If pText.Substring(lIdx, 4).ToLower = "</b>" Then
						lBoldCount -= 1
						lIdx += 4
						Continue Do
					End If
				End If

				' Ending italic?
				If lCharCount >= 4 Then
					If pText.Substring(lIdx, 4).ToLower = "</i>" Then
						lItalicCount -= 1
						lIdx += 4
						Continue Do
					End If
				End If

				' Need a new portion?
				If lTextLine.Portions.Count = 0 OrElse (lTextLine.Portions.Last.Bold <> (lBoldCount > 0)) OrElse (lTextLine.Portions.Last.Italic <> (lItalicCount > 0)) Then
					lTextLine.Portions.Add(New GdiPlusTextPortion)
				End If

				With lTextLine.Portions.Last
					.Bold = lBoldCount > 0
					.Italic = lItalicCount > 0
					.Text &= pText.Substring(lIdx, 1)
				End With
				lIdx += 1

			Loop

			Return lTextLine

		End Function

		''' <summary>
		''' Returns this text line as plain text.
		''' </summary>
		Friend Function ToPlainText() As String

			' Joins portion texts without markup, so for parsed lines this is the input minus the
			' four tags.
			Dim lBuilder As New StringBuilder

			For Each lPortion In Portions
				lBuilder.Append(lPortion.Text)
			Next

			Return lBuilder.ToString()

		End Function

	End Class

End Namespace
