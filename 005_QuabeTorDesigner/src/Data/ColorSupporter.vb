' Converts an HTML/CSS colour string, such as "#FF0000" or "Red", into a Color.
Imports System.Drawing

Namespace Data

    Friend Class ColorSupporter

        Friend Shared Function ConvertToColor(pCssValue As String) As Color

            Return ColorTranslator.FromHtml(pCssValue)

        End Function

    End Class

End Namespace
