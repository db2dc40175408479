Imports System.Drawing

Namespace Rendering.GdiPlus

	''' <summary>
	''' Represents a portion of text of a single font within a single line, but not line breaks.
	''' </summary>
	Friend Class GdiPlusTextPortion

		''' <summary>
		''' Text portion's text.
		''' </summary>
		Friend Property Text As String = String.Empty

		''' <summary>
		''' Indicates whether the text portion is bold.
		''' </summary>
		Friend Property Bold As Boolean = False

		''' <summary>
		''' Indicates whether the text portion is italic.
		''' </summary>
		Friend Property Italic As Boolean = False

		''' <summary>
		''' Gets the portion's font style.
		''' </summary>
		Friend ReadOnly Property Style As FontStyle
			Get

				' Flags combine, so a bold italic portion gets Bold Or Italic.
				Dim lStyle As FontStyle = FontStyle.Regular
				If Bold Then lStyle = lStyle Or FontStyle.Bold
				If Italic Then lStyle = lStyle Or FontStyle.Italic

				Return lStyle

			End Get
		End Property

		''' <summary>
		''' Gets a copy of this text portion.
		''' </summary>
		Friend Function GetClone() As GdiPlusTextPortion
			Return New GdiPlusTextPortion With {.Text = Me.Text, .Bold = Me.Bold, .Italic = Me.Italic}
		End Function

		''' <summary>
		''' Gets a font based on the provided font, by applying the text portion's font style.
		''' </summary>
		Friend Function GetFont(pBaseFont As Font) As Font
			' Returns a new Font on every call; the caller owns it and must dispose it.
			Return New Font(pBaseFont, Style)
		End Function

		''' <summary>
		''' Parses the text into words.
		''' </summary>
		Friend Function GetWords() As IEnumerable(Of String)
			' Splits on single spaces only: "a  b" gives "a", "", "b", and a leading or trailing
			' space gives an empty first or last word.
			Return Text.Split(CChar(Space(1)))
		End Function

	End Class

End Namespace
