' Base for sheets shown inside a Window. The sheet fills its parent in both directions, stacks its
' content vertically from the top left, and sets the title padding, the title spacing and the
' header button style. Subclasses must give the window width and height and may override
' OnWindowClose. The Window property looks up the parent chain for the hosting window.
Imports QuabeTor.Server.Web

Namespace Ui
  Friend MustInherit Class WindowSheet
    Inherits Sheet

#Region "MustOverride"
    Friend MustOverride Function GetWindowWidth() As ComponentLength

    Friend MustOverride Function GetWindowHeight() As ComponentLength
#End Region

#Region "Properties"
    Protected ReadOnly Property Window As Window
      Get
        Return Me.GetParent(Of Window)()
      End Get
    End Property
#End Region

#Region "Constructors"
    Friend Sub New(pSymbol As Symbol, pTitle As String)
      MyBase.New(pSymbol, pTitle)
    End Sub
#End Region

#Region "Protected methods"
    Friend Overrides Function GetBoxWidth() As ComponentLength
      Return ComponentLength.FromPercentage(100)
    End Function

    Friend Overrides Function GetBoxHeight() As ComponentLength
      Return ComponentLength.FromPercentage(100)
    End Function

    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function

    Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
      Return ControlHorizontalAlignment.Left
    End Function

    Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
      Return ControlVerticalAlignment.Top
    End Function

    ''' <summary>
    ''' Returns the base type's name, so every subclass reports WindowSheet here rather than its own
    ''' type name.
    ''' </summary>
    Protected Overrides Function GetBaseSheetTypeName() As String
      Return GetType(WindowSheet).Name
    End Function

    Protected Overrides Function GetTitleContainerStyleProperties() As Web.CssStylePropertyCollection
      ' 16 pixels above and below the title and 23 on each side.
      Return New CssStylePropertyCollection(CssStylePaddingTopProperty.FromPixels(16),
                                            CssStylePaddingBottomProperty.FromPixels(16),
                                            CssStylePaddingLeftProperty.FromPixels(23),
                                            CssStylePaddingRightProperty.FromPixels(23))
    End Function

    Protected Overrides Function GetTitleContainerStackSpacing() As Double
      Return 9
    End Function

    Protected Overrides Function GetHeaderButtonStyleProperties() As Web.CssStylePropertyCollection
      ' Header buttons use a 14-point font with 10 pixels of space on their left.
      Return New CssStylePropertyCollection(CssStyleFontSizeProperty.FromPoints(14),
                                            CssStyleMarginLeftProperty.FromPixels(10))
    End Function
#End Region

#Region "Friend methods"
    ''' <summary>
    ''' Does nothing by default; a sheet overrides it to add its own closing behaviour.
    ''' </summary>
    Friend Overridable Sub OnWindowClose()
    End Sub
#End Region

  End Class
End Namespace
