' Represents the CSS vertical-align declaration as a text value and converts between it and the
' VerticalContentAlignment enumeration from the Data namespace. The private constructor means
' instances come only from the shared factories: top, middle, bottom, an enumeration member
' through FromVerticalContentAlignment, or any string through FromVerticalAlign.
' ToVerticalContentAlignment undoes the enumeration mapping for the three keywords, so Top, Middle
' and Bottom convert back unchanged.
Imports QuabeTor.Server.Data

Namespace Web

    ''' <summary>
    ''' A vertical-align style value property.
    ''' </summary>
    Friend Class CssStyleVerticalAlignProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        ''' <summary>
        ''' Constant CSS property name returned by Name for every instance.
        ''' </summary>
        Private _Name As String = "vertical-align"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing a vertical alignment value.
        ''' </summary>
        ''' <param name="pText">The text value.</param>
        Private Sub New(ByVal pText As String)
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        Friend Shared Function FromTop() As CssStyleVerticalAlignProperty
            Return New CssStyleVerticalAlignProperty("top")
        End Function
        Friend Shared Function FromMiddle() As CssStyleVerticalAlignProperty
            Return New CssStyleVerticalAlignProperty("middle")
        End Function
        Friend Shared Function FromBottom() As CssStyleVerticalAlignProperty
            Return New CssStyleVerticalAlignProperty("bottom")
        End Function
        ''' <summary>
        ''' Delegates each of the three handled alignments to its keyword factory, e.g.
        ''' VerticalContentAlignment.Middle gives middle. Any other member throws, so a new
        ''' alignment needs a case here and in ToVerticalContentAlignment.
        ''' </summary>
        Friend Shared Function FromVerticalContentAlignment(ByVal pAlignment As Data.VerticalContentAlignment) As CssStyleVerticalAlignProperty
            Select Case pAlignment
                Case VerticalContentAlignment.Top
                    Return FromTop()
                Case VerticalContentAlignment.Middle
                    Return FromMiddle()
                Case VerticalContentAlignment.Bottom
                    Return FromBottom()
                Case Else
                    Throw New Exception($"The vertical content alignment '{pAlignment.ToString}' cannot be converted to a CSS style vertical-align property.")
            End Select
        End Function
        ''' <summary>
        ''' Stores the string as supplied with no validation; text other than top, middle or bottom
        ''' only fails if it is later converted to an alignment.
        ''' </summary>
        Friend Shared Function FromVerticalAlign(ByVal pVerticalAlign As String) As CssStyleVerticalAlignProperty
            Return New CssStyleVerticalAlignProperty(pVerticalAlign)
        End Function
#End Region

#Region "Public methods"
        ''' <summary>
        ''' Matches on the lower-cased text, so Top and TOP both give VerticalContentAlignment.Top;
        ''' any other text, including other CSS vertical-align keywords, throws.
        ''' </summary>
        Friend Function ToVerticalContentAlignment() As VerticalContentAlignment
            Select Case Me.Text.ToLower
                Case "top"
                    Return VerticalContentAlignment.Top
                Case "middle"
                    Return VerticalContentAlignment.Middle
                Case "bottom"
                    Return VerticalContentAlignment.Bottom
                Case Else
                    Throw New Exception($"The vertical-align '{Me.Text}' cannot be converted to a vertical content alignment.")
            End Select
        End Function

#End Region
    End Class 'CssStyleVerticalAlignProperty

End Namespace
