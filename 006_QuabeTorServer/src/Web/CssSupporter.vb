Imports System.Drawing
Imports AngleSharp.Css.Dom
Imports AngleSharp.Css.Parser

Namespace Web
  ''' <summary>
  ''' Provides a supporter for CSS related tasks
  ''' </summary>
  Friend Class CssSupporter

    ''' <summary>
    ''' Keyed by the raw input. Input is lowercased only before parsing, so "Red" and "red" are
    ''' cached separately, and entries are never removed.
    ''' </summary>
    Private Shared ReadOnly Property CachedColorsByCssValue As Server.Collections.ConcurrentDictionary(Of String, Color) = new Server.Collections.ConcurrentDictionary(Of String, Color)

    ''' <summary>
    ''' Minifies the CSS code by removing unnecessary characters and White Space, like in .net min.js files
    ''' </summary>
    ''' <param name="pCode">The css code</param>
    ''' <returns>The minified css code</returns>
    Friend Shared Function Minify(pCode As String) As String

      'Minify the code
      Dim res As NUglify.UglifyResult = NUglify.Uglify.Css(pCode)

      'If there is an error, simply report an error
      If res.HasErrors Then Throw New Exception($"CSS minify failed due to error '{res.Errors.First.ErrorCode}: {res.Errors.First.Message}'.")

      Return res.Code

    End Function

    ''' <summary>
    ''' Converts the specified pixels to points
    ''' </summary>
    ''' <param name="pPixels">The pixels</param>
    ''' <returns>The points</returns>
    Friend Shared Function ConvertPixelsToPoints(pPixels As Integer) As Integer
      ' The ratio is 96 px to 72 pt, so the result is three quarters of the input. 12 px gives 9
      ' pt, and 10 px gives 7.5, which Convert.ToInt32 rounds half to even, to 8.
      Return Convert.ToInt32(pPixels / (96 / 72))
    End Function

    ''' <summary>
    ''' Converts the specified points to pixels
    ''' </summary>
    ''' <param name="pPoints">The points</param>
    ''' <returns>The pixels</returns>
    Friend Shared Function ConvertPointsToPixels(pPoints As Integer) As Integer
      ' The ratio is 72 pt to 96 px, so the result is four thirds of the input. 9 pt gives 12 px,
      ' and 4 pt gives 5.33, which rounds to 5.
      Return Convert.ToInt32(pPoints * (96 / 72))
    End Function

    ''' <summary>
    ''' Converts the specified css color value to the corresponding System.Color. We support all AngleSharp's CSS values.
    ''' </summary>
    ''' <param name="pCssColor">The css color value</param>
    ''' <returns>The color</returns>
    Friend Shared Function ConvertCssValueToColor(pCssColor As String) As Color

      Dim res As Color = Color.Empty

      'As a workaround, use the AngleSharp's CSS parser by parsing the color style and converting the parsed color to the System.Color
      Try
        'Lock the cache, we don't want to concurr calls to be able to insert the same item, the concurrent dictionary might be not able to handle it
        Using CachedColorsByCssValue.CreateLock
          'If in the cache return right away
          If CachedColorsByCssValue.ContainsKey(pCssColor) Then Return CachedColorsByCssValue(pCssColor)
        End Using

        'Not found in cache, analyze value
        res = ConvertCssValueToColor(New CssParser().ParseDeclaration($"color:{pCssColor.ToLower}").First.RawValue)

        'Lock the cache, we don't want to concurr calls to be able to insert the same item, the concurrent dictionary might be not able to handle it
        Using CachedColorsByCssValue.CreateLock
          'And to avoid that a concurrent call inserted the item while we analyzed the value, check that once again
          If Not CachedColorsByCssValue.ContainsKey(pCssColor) Then CachedColorsByCssValue.Add(pCssColor, res)
        End Using

        'And provide the result
        Return res

      Catch ex As Exception
        ' Any failure is wrapped here, including a value that parses to no declaration, where
        ' First throws.
        Throw New Exception($"The CSS value '{pCssColor}' could not be converted to a color.", ex)
      End Try

    End Function

    ''' <summary>
    ''' Converts the specified AngleSharp's CSS value to the corresponding System.Color
    ''' </summary>
    ''' <param name="pValue">The css value</param>
    ''' <returns>The color</returns>
    Friend Shared Function ConvertCssValueToColor(pValue As ICssValue) As Color

      'This means "no color"
      if pValue.CssText = "initial" then
        ' For "initial", the channels are read through the wrapped Value, not from the value
        ' itself.
        with CObj(pValue).Value
          Return Color.FromArgb(CInt(.A), CInt(.R), CInt(.G), CInt(.B))
        End With
      End If

      'otherwise fetch the value (as color)
      With CObj(pValue)
        ' Late-bound access. A parsed value without A, R, G and B members fails only at runtime.
        Return Color.FromArgb(CInt(.A), CInt(.R), CInt(.G), CInt(.B))
      End With

    End Function

  End Class
End Namespace
