' Represents the CSS border-right-style declaration as a text keyword. Instances come from
' fixed-keyword factories, from arbitrary text, or from a LineType. ToLineType maps the keyword
' back to a LineType.
Namespace Web

  ' The border-right-style CSS property sets the line style of an element's right border.
  ' https://developer.mozilla.org/en-US/docs/Web/CSS/border-right-style

  Friend Class CssStyleBorderRightStyleProperty
    Inherits CssStyleTextValueProperty

#Region "Constructors"

    Private Sub New(ByVal pText As String)

      MyBase.New(pText)

    End Sub

#End Region

#Region "Properties"

#Region "Properties - Friend"

    Friend Overrides ReadOnly Property Name As String
      Get
        Return "border-right-style"
      End Get
    End Property

#End Region

#End Region

#Region "Methods"

#Region "Methods - Public"

    Friend Shared Function FromNone() As CssStyleBorderRightStyleProperty

      Return New CssStyleBorderRightStyleProperty("none")

    End Function

    Friend Shared Function FromHidden() As CssStyleBorderRightStyleProperty

      Return New CssStyleBorderRightStyleProperty("hidden")

    End Function

    Friend Shared Function FromDotted() As CssStyleBorderRightStyleProperty

      Return New CssStyleBorderRightStyleProperty("dotted")

    End Function

    Friend Shared Function FromDashed() As CssStyleBorderRightStyleProperty

      Return New CssStyleBorderRightStyleProperty("dashed")

    End Function

    Friend Shared Function FromSolid() As CssStyleBorderRightStyleProperty

      Return New CssStyleBorderRightStyleProperty("solid")

    End Function

    Friend Shared Function FromDouble() As CssStyleBorderRightStyleProperty

      Return New CssStyleBorderRightStyleProperty("double")

    End Function

    ''' <summary>
    ''' Five LineType values map to keywords; any other value throws. A LineType converted here and
    ''' back through ToLineType returns the same value.
    ''' </summary>
    Friend Shared Function FromLineType(ByVal pLineType As Data.LineType) As CssStyleBorderRightStyleProperty

      Select Case pLineType

        Case Data.LineType.None

          Return FromNone()

        Case Data.LineType.SingleSolid

          Return FromSolid()

        Case Data.LineType.SingleDotted

          Return FromDotted()

        Case Data.LineType.SingleDashed

          Return FromDashed()

        Case Data.LineType.DoubleSolid

          Return FromDouble()

        Case Else

          Throw New Exception("The line type alignment '" + pLineType.ToString + "' cannot be converted to a CSS style border-right-style property.")

      End Select

    End Function

    ''' <summary>
    ''' The text is taken without validation, so a value such as "inset" can be created here but
    ''' makes ToLineType throw later.
    ''' </summary>
    Friend Shared Function FromBorderRightStyle(ByVal pBorderRightStyle As String) As CssStyleBorderRightStyleProperty

      Return New CssStyleBorderRightStyleProperty(pBorderRightStyle)

    End Function

    ''' <summary>
    ''' Matching is case-insensitive, so "Dashed" gives SingleDashed. "hidden" has no line type and
    ''' throws, even though FromHidden can create it.
    ''' </summary>
    Friend Function ToLineType() As Data.LineType

      Select Case Me.Text.ToLower

        Case "none"

          Return Data.LineType.None

        Case "solid"

          Return Data.LineType.SingleSolid

        Case "dotted"

          Return Data.LineType.SingleDotted

        Case "dashed"

          Return Data.LineType.SingleDashed

        Case "double"

          Return Data.LineType.DoubleSolid

        Case Else

          Throw New Exception("The border-right-style '" + Me.Text + "' cannot be converted to a line type.")

      End Select

    End Function

#End Region

#End Region

  End Class

End Namespace
