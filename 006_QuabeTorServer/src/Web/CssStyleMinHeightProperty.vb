' Represents the CSS min-height declaration as a length made of a Double magnitude and the
' LengthType unit chosen by the factory used. The constructor is protected; the shared factories
' cover pixels, points, percentage, auto and minimum content, and this class has no viewport
' factory.
Namespace Web

    ''' <summary>
    ''' A min-height style property.
    ''' </summary>
    Friend Class CssStyleMinHeightProperty
        Inherits CssStyleLengthValueProperty

#Region "Properties"
        Private _Name As String = "min-height"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new min-height style property for a length value.
        ''' </summary>
        ''' <param name="pValue">The length.</param>
        ''' <param name="pLength">The type of length value</param>
        Protected Sub New(ByVal pValue As Double, ByVal pLength As LengthType)
            ' The magnitude and unit are passed straight to the length base class; only the
            ' property name is defined here.
            MyBase.New(pValue, pLength)
        End Sub ' New
#End Region

#Region "Shared methods"
        Friend Shared Function FromPixels(ByVal pPixels As Double) As CssStyleMinHeightProperty
            Return New CssStyleMinHeightProperty(pPixels, LengthType.Pixels)
        End Function
        Friend Shared Function FromPoints(ByVal pPoints As Double) As CssStyleMinHeightProperty
            Return New CssStyleMinHeightProperty(pPoints, LengthType.Points)
        End Function
        Friend Shared Function FromPercentage(ByVal pPercentage As Double) As CssStyleMinHeightProperty
            Return New CssStyleMinHeightProperty(pPercentage, LengthType.Percentage)
        End Function
        Friend Shared Function FromAuto() As CssStyleMinHeightProperty
            ' Auto has no magnitude, so Double.MinValue only fills the value slot and the Auto
            ' length type identifies the keyword.
            Return New CssStyleMinHeightProperty(Double.MinValue, LengthType.Auto)
        End Function
        Friend Shared Function FromMinimumContent() As CssStyleMinHeightProperty
            ' Minimum content is also a keyword rather than a number, so it reuses the
            ' Double.MinValue filler and relies on the MinimumContent length type alone.
            Return New CssStyleMinHeightProperty(Double.MinValue, LengthType.MinimumContent)
        End Function
#End Region

    End Class ' CssStyleMinHeightProperty

End Namespace
