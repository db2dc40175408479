Namespace Fonts
	Friend Class FontSupporter

#Region "Construction and Destruction"

#End Region

#Region "Properties"

#End Region

#Region "Methods"

		''' <summary>
		''' GDI+ silently substitutes another family for unknown names, so the StartsWith check
		''' detects substitution. Tries the family name with " Regular" first, then the bare family,
		''' then falls back to Times New Roman.
		''' </summary>
		Friend Shared Function EvaluateRegularFont(pFamilyName As String) As FontSettings
			Dim lResult As FontSettings
			Dim lFont As Font = Nothing

			' According to Microsoft:
			' ------------------------
			' If the font name is appended with the style, then GDI+ will attempt to instantiate the font with the given style.
			' If the given style is unavailable, then GDI+ will substitute another style to approximate the given style.
			' For example, if you specify a font named Arial with a style of Regular and the only style available for Arial is Bold,
			' GDI+ will instantiate the font with the Bold style.
			' Attempting to create a font with a style other than Regular, when that font as a Regular style, will not throw an exception.
			' Only if all possible combinations for an attempted style are unavailable will GDI+ throw a System.Drawing.FontSyle exception.

			lFont = New Font(pFamilyName & " " & System.Drawing.FontStyle.Regular.ToString(), 10)
			If lFont.Name.ToLower().StartsWith(pFamilyName.ToLower()) Then
				lResult = New FontSettings(lFont.Name, False)
			Else
				lFont.Dispose()
				lFont = New Font(pFamilyName, 10)

				If lFont.Name.ToLower().StartsWith(pFamilyName.ToLower()) Then
					lResult = New FontSettings(lFont.Name, False)
				Else
					lResult = New FontSettings("Times New Roman", False)
				End If
			End If

			lFont.Dispose()
			Return lResult
		End Function

		''' <summary>
		''' A SemiBold face carries its own weight, so Bold is False. When only the bare family or
		''' the fallback resolves, Bold is True so the caller emboldens it.
		''' </summary>
		Friend Shared Function EvaluateSemiBoldFont(pFamilyName As String) As FontSettings
			Dim lResult As FontSettings
			Dim lFont As Font = Nothing

			' According to Microsoft:
			' ------------------------
			' If the font name is appended with the style, then GDI+ will attempt to instantiate the font with the given style.
			' If the given style is unavailable, then GDI+ will substitute another style to approximate the given style.
			' For example, if you specify a font named Arial with a style of Regular and the only style available for Arial is Bold,
			' GDI+ will instantiate the font with the Bold style.
			' Attempting to create a font with a style other than Regular, when that font as a Regular style, will not throw an exception.
			' Only if all possible combinations for an attempted style are unavailable will GDI+ throw a System.Drawing.FontSyle exception.

			lFont = New Font(pFamilyName & " SemiBold", 10)

			If lFont.Name.ToLower().StartsWith(pFamilyName.ToLower()) Then
				lResult = New FontSettings(lFont.Name, False)
			Else
				lFont.Dispose()
				lFont = New Font(pFamilyName, 10)
				If lFont.Name.ToLower().StartsWith(pFamilyName.ToLower()) Then
					lResult = New FontSettings(lFont.Name, True)
				Else
					lResult = New FontSettings("Times New Roman", True)
				End If
			End If

			lFont.Dispose()
			Return lResult
		End Function

#End Region

	End Class
End Namespace
