' Represents the CSS font-weight declaration as a whole number, with factories for the keyword
' weights normal (400) and bold (700) and for any other value. ToCssValue writes the number with
' the invariant culture, so 700 is emitted as the plain digits 700 whatever the server's regional
' settings are.
Imports System.Globalization

Namespace Web

    ''' <summary>
    ''' A font-weight style value property.
    ''' </summary>
    Friend Class CssStyleFontWeightProperty
        Inherits CssStyleInt32ValueProperty

#Region "Properties"
        Private _Name As String = "font-weight"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing a font weight value.
        ''' </summary>
        ''' <param name="pValue">The weight value.</param>
        Protected Sub New(ByVal pValue As Integer)
            MyBase.New(pValue)
        End Sub ' New
#End Region

#Region "Shared methods"
        Friend Shared Function FromNormal() As CssStyleFontWeightProperty
            Return New CssStyleFontWeightProperty(400)
        End Function
        Friend Shared Function FromBold() As CssStyleFontWeightProperty
            Return New CssStyleFontWeightProperty(700)
        End Function
        ''' <summary>
        ''' Takes any integer without a range check; the number is written out exactly as given.
        ''' </summary>
        Friend Shared Function FromValue(ByVal pValue As Integer) As CssStyleFontWeightProperty
            Return New CssStyleFontWeightProperty(pValue)
        End Function
#End Region

        Friend Overrides Function ToCssValue() As String
            ' The invariant culture keeps the output free of culture-specific formatting, such as
            ' a different minus sign for negative values.
            Return Me.Value.ToString(CultureInfo.InvariantCulture)
        End Function

    End Class 'CssStyleFontWeightProperty

End Namespace
