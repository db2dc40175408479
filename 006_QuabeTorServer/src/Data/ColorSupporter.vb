' Converts loosely typed values to Color, routing text through the CSS converter and wrapping any
' failure in an exception that names the value and its type.
Imports System.Drawing

Namespace Data
	Friend Class ColorSupporter

#Region "Methods"

#Region "ColorSupporter - FromValue"
		Friend Shared Function FromValue(pValue As Object) As Color
			Try
				If (pValue Is Nothing) Then
					' For the Color structure, Nothing yields its default, Color.Empty.
					Return Nothing
				ElseIf (TypeOf (pValue) Is Color) Then
					Return CType(pValue, Color)
				ElseIf (TypeSupporter.IsOfNumericType(pValue) = True) Then
					' The number is read as packed ARGB, e.g. -16777216 (0xFF000000) is opaque
					' black.
					Return Color.FromArgb(Convert.ToInt32(pValue))
				Else

					Return FromCssColorValue(pValue.ToString)

				End If
			Catch ex As Exception
				Throw New Exception("The value '" & pValue.ToString & "' of type '" & pValue.GetType.Name & "' could not be converted to a color.", ex)
			End Try
		End Function
		Friend Shared Function FromValue(pValue As Object, pExceptionMessage As String) As Color
			Try
				Return FromValue(pValue)
			Catch ex As Exception
				Throw New Exception(pExceptionMessage, ex)
			End Try
		End Function

		Friend Shared Function FromCssColorValue(pValue As String) As Color
			Return Web.CssSupporter.ConvertCssValueToColor(pValue)
		End Function

#End Region

#Region "ColorSupporter - ValidateHexCode"
		Friend Shared Function ValidateHexCode(pCode As String) As Boolean
			' Accepts a hash followed by exactly six or three hex digits: "#1a2B3c" and "#fff"
			' pass, "#ffff" fails.
			Return Text.RegularExpressionSupporter.Matches("^#([A-Fa-f0-9]{6}|[A-Fa-f0-9]{3})$", pCode)
		End Function
#End Region

#End Region

	End Class

End Namespace
