' Represents the CSS border-bottom-style declaration as a text keyword. Instances come from
' fixed-keyword factories, from arbitrary text, or from a LineType. ToLineType maps the keyword
' back to a LineType.
Namespace Web

  ' The CSS border-bottom-style property specifies the line style of an element's bottom border.
  ' https://developer.mozilla.org/en-US/docs/Web/CSS/border-bottom-style

  Friend Class CssStyleBorderBottomStyleProperty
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
        Return "border-bottom-style"
      End Get
    End Property

#End Region

#End Region

#Region "Methods"

#Region "Methods - Public"

    Friend Shared Function FromNone() As CssStyleBorderBottomStyleProperty

      Return New CssStyleBorderBottomStyleProperty("none")

    End Function

    Friend Shared Function FromHidden() As CssStyleBorderBottomStyleProperty

      Return New CssStyleBorderBottomStyleProperty("hidden")

    End Function

    Friend Shared Function FromDotted() As CssStyleBorderBottomStyleProperty

      Return New CssStyleBorderBottomStyleProperty("dotted")

    End Function

    Friend Shared Function FromDashed() As CssStyleBorderBottomStyleProperty

      Return New CssStyleBorderBottomStyleProperty("dashed")

    End Function

    Friend Shared Function FromSolid() As CssStyleBorderBottomStyleProperty

      Return New CssStyleBorderBottomStyleProperty("solid")

    End Function

    Friend Shared Function FromDouble() As CssStyleBorderBottomStyleProperty

      Return New CssStyleBorderBottomStyleProperty("double")

    End Function

    ''' <summary>
    ''' Five LineType values map to keywords; any other value throws. A LineType converted here and
    ''' back through ToLineType returns the same value.
    ''' </summary>
    Friend Shared Function FromLineType(ByVal pLineType As Data.LineType) As CssStyleBorderBottomStyleProperty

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

          Throw New Exception("The line type alignment '" + pLineType.ToString + "' cannot be converted to a CSS style border-bottom-style property.")

      End Select

    End Function

    ''' <summary>
    ''' The text is taken without validation, so a value such as "groove" can be created here but
    ''' makes ToLineType throw later.
    ''' </summary>
    Friend Shared Function FromBorderBottomStyle(ByVal pBorderBottomStyle As String) As CssStyleBorderBottomStyleProperty

      Return New CssStyleBorderBottomStyleProperty(pBorderBottomStyle)

    End Function

    ''' <summary>
    ''' Matching is case-insensitive, so "SOLID" gives SingleSolid. "hidden" has no line type and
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

          Throw New Exception("The border-bottom-style '" + Me.Text + "' cannot be converted to a line type.")

      End Select

    End Function

#End Region

#End Region

  End Class

End Namespace
