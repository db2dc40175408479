' Represents the CSS border-left-style declaration as a text value and converts it to and from the
' LineType enumeration in the Data namespace. The constructor is private, so instances come only
' from the shared factories: fixed keywords, a LineType through FromLineType, or any raw string
' through FromBorderLeftStyle. ToLineType reverses FromLineType for the five keywords they share,
' so a LineType survives a round trip unchanged, while hidden or arbitrary text does not.
Imports QuabeTor.Server.Data

Namespace Web

    ''' <summary>
    ''' A border-left-style value property.
    ''' </summary>
    Friend Class CssStyleBorderLeftStyleProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        ''' <summary>
        ''' Fixed CSS property name reported through Name; every instance of this class has the same
        ''' name, whatever its text.
        ''' </summary>
        Private _Name As String = "border-left-style"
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
        Friend Shared Function FromNone() As CssStyleBorderLeftStyleProperty
            Return New CssStyleBorderLeftStyleProperty("none")
        End Function
        Friend Shared Function FromHidden() As CssStyleBorderLeftStyleProperty
            Return New CssStyleBorderLeftStyleProperty("hidden")
        End Function
        Friend Shared Function FromDotted() As CssStyleBorderLeftStyleProperty
            Return New CssStyleBorderLeftStyleProperty("dotted")
        End Function
        Friend Shared Function FromDashed() As CssStyleBorderLeftStyleProperty
            Return New CssStyleBorderLeftStyleProperty("dashed")
        End Function
        Friend Shared Function FromSolid() As CssStyleBorderLeftStyleProperty
            Return New CssStyleBorderLeftStyleProperty("solid")
        End Function
        Friend Shared Function FromDouble() As CssStyleBorderLeftStyleProperty
            Return New CssStyleBorderLeftStyleProperty("double")
        End Function
        ''' <summary>
        ''' Maps each of the five LineType members to its keyword through the matching factory, e.g.
        ''' LineType.DoubleSolid gives the text double. Any other member throws, so a new LineType
        ''' member needs a case here and in ToLineType.
        ''' </summary>
        Friend Shared Function FromLineType(ByVal pLineType As LineType) As CssStyleBorderLeftStyleProperty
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
                    Throw New Exception($"The line type alignment '{pLineType.ToString}' cannot be converted to a CSS style border-left-style property.")
            End Select
        End Function
        ''' <summary>
        ''' Wraps the string as given with no check, so text that ToLineType does not recognise only
        ''' fails later, when it is converted back.
        ''' </summary>
        Friend Shared Function FromBorderLeftStyle(ByVal pBorderLeftStyle As String) As CssStyleBorderLeftStyleProperty
            Return New CssStyleBorderLeftStyleProperty(pBorderLeftStyle)
        End Function
#End Region

#Region "Public methods"
        ''' <summary>
        ''' Compares the lower-cased text, so Solid and SOLID both give SingleSolid. The hidden
        ''' keyword from FromHidden has no case here and throws, as does any text outside the five
        ''' listed keywords.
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
                    Throw New Exception($"The border-left-style '{Me.Text}' cannot be converted to a line type.")
            End Select
        End Function

#End Region
    End Class 'CssStyleBorderLeftStyleProperty

End Namespace
