' Represents the CSS border-top-style declaration as a text value and translates between it and
' the LineType enumeration from the Data namespace. Because the constructor is private, callers
' build instances only through the shared factories: fixed keywords, FromLineType for an
' enumeration member, or FromBorderTopStyle for any raw string. ToLineType undoes FromLineType for
' the five shared keywords, so a LineType converts back unchanged, but hidden or free text cannot
' be converted back.
Imports QuabeTor.Server.Data

Namespace Web

    ''' <summary>
    ''' A border-top-style value property.
    ''' </summary>
    Friend Class CssStyleBorderTopStyleProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        ''' <summary>
        ''' Constant CSS property name returned by Name; it does not depend on the text held by the
        ''' instance.
        ''' </summary>
        Private _Name As String = "border-top-style"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing a border style value.
        ''' </summary>
        ''' <param name="pText">The text value.</param>
        Private Sub New(ByVal pText As String)
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        Friend Shared Function FromNone() As CssStyleBorderTopStyleProperty
            Return New CssStyleBorderTopStyleProperty("none")
        End Function
        Friend Shared Function FromHidden() As CssStyleBorderTopStyleProperty
            Return New CssStyleBorderTopStyleProperty("hidden")
        End Function
        Friend Shared Function FromDotted() As CssStyleBorderTopStyleProperty
            Return New CssStyleBorderTopStyleProperty("dotted")
        End Function
        Friend Shared Function FromDashed() As CssStyleBorderTopStyleProperty
            Return New CssStyleBorderTopStyleProperty("dashed")
        End Function
        Friend Shared Function FromSolid() As CssStyleBorderTopStyleProperty
            Return New CssStyleBorderTopStyleProperty("solid")
        End Function
        Friend Shared Function FromDouble() As CssStyleBorderTopStyleProperty
            Return New CssStyleBorderTopStyleProperty("double")
        End Function
        ''' <summary>
        ''' Picks the keyword factory for each of the five handled LineType members, e.g.
        ''' LineType.SingleDashed produces dashed. Unhandled members throw, so adding a LineType
        ''' member means extending both this method and ToLineType.
        ''' </summary>
        Friend Shared Function FromLineType(ByVal pLineType As LineType) As CssStyleBorderTopStyleProperty
            Select Case pLineType
                Case LineType.None
                    Return FromNone()
                Case LineType.SingleSolid
                    Return FromSolid()
                Case LineType.SingleDotted
                    Return FromDotted()
                Case LineType.SingleDashed
                    Return FromDashed()
                Case LineType.DoubleSolid
                    Return FromDouble()
                Case Else
                    Throw New Exception($"The line type alignment '{pLineType.ToString}' cannot be converted to a CSS style border-top-style property.")
            End Select
        End Function
        ''' <summary>
        ''' Accepts any string unchecked; unknown text is only rejected if ToLineType is called on
        ''' it later.
        ''' </summary>
        Friend Shared Function FromBorderTopStyle(ByVal pBorderTopStyle As String) As CssStyleBorderTopStyleProperty
            Return New CssStyleBorderTopStyleProperty(pBorderTopStyle)
        End Function
#End Region

#Region "Public methods"
        ''' <summary>
        ''' Lower-cases the text before matching, so Dotted or DOTTED both map to SingleDotted. Text
        ''' from FromHidden, or anything besides the five keywords, reaches Case Else and throws.
        ''' </summary>
        Friend Function ToLineType() As LineType
            Select Case Me.Text.ToLower
                Case "none"
                    Return LineType.None
                Case "solid"
                    Return LineType.SingleSolid
                Case "dotted"
                    Return LineType.SingleDotted
                Case "dashed"
                    Return LineType.SingleDashed
                Case "double"
                    Return LineType.DoubleSolid
                Case Else
                    Throw New Exception($"The border-top-style '{Me.Text}' cannot be converted to a line type.")
            End Select
        End Function

#End Region
    End Class 'CssStyleBorderTopStyleProperty

End Namespace
