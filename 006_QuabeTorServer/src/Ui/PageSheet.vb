' Defines a sheet that fills the whole page area, 100 percent wide and high, with fixed title
' padding of 20 by 30 pixels, 12 units of title spacing and 18-point header buttons with a
' 10-pixel left margin.
Imports QuabeTor.Server.Web

Namespace Ui
Friend MustInherit Class PageSheet
   Inherits Sheet

   Friend Sub New(pSymbol As Symbol, pTitle As String)
      MyBase.New(pSymbol, pTitle)
   End Sub

   Friend Overrides Function GetBoxWidth() As ComponentLength
      Return ComponentLength.FromPercentage(100)
   End Function
   Friend Overrides Function GetBoxHeight() As ComponentLength
      Return ComponentLength.FromPercentage(100)
   End Function

   ''' <summary>
   ''' Returns the PageSheet name itself, not the runtime type, so every derived page sheet reports
   ''' the same base type name.
   ''' </summary>
   Protected Overrides Function GetBaseSheetTypeName() As String
      Return GetType(PageSheet).Name()
   End Function
   Protected Overrides Function GetTitleContainerStyleProperties() As CssStylePropertyCollection
      Return New CssStylePropertyCollection(CssStylePaddingTopProperty.FromPixels(20), CssStylePaddingBottomProperty.FromPixels(20), CssStylePaddingLeftProperty.FromPixels(30), CssStylePaddingRightProperty.FromPixels(30))
   End Function
   Protected Overrides Function GetTitleContainerStackSpacing() As Double
      Return 12
   End Function
   Protected Overrides Function GetHeaderButtonStyleProperties() As CssStylePropertyCollection
      Return New CssStylePropertyCollection(CssStyleFontSizeProperty.FromPoints(18), CssStyleMarginLeftProperty.FromPixels(10))
   End Function
End Class
End Namespace
