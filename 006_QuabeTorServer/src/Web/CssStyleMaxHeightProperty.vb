' Represents the CSS max-height declaration as a length: a Double magnitude paired with a
' LengthType unit that depends on which factory is used. The constructor is protected, so callers
' choose pixels, points, percentage, viewport-height percentage or auto through the shared
' factories.
Namespace Web

    ''' <summary>
    ''' A max-height style property.
    ''' </summary>
    Friend Class CssStyleMaxHeightProperty
        Inherits CssStyleLengthValueProperty

#Region "Properties"
        Private _Name As String = "max-height"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new max-height style property for a length value.
        ''' </summary>
        ''' <param name="pValue">The length.</param>
        ''' <param name="pLength">The type of length value</param>
        Protected Sub New(ByVal pValue As Double, ByVal pLength As LengthType)
            ' Both the magnitude and its unit go to the length base class unchanged; this class
            ' adds only the property name.
            MyBase.New(pValue, pLength)
        End Sub ' New
#End Region

#Region "Shared methods"
        Friend Shared Function FromPixels(ByVal pPixels As Double) As CssStyleMaxHeightProperty
            Return New CssStyleMaxHeightProperty(pPixels, LengthType.Pixels)
        End Function
        Friend Shared Function FromPoints(ByVal pPoints As Double) As CssStyleMaxHeightProperty
            Return New CssStyleMaxHeightProperty(pPoints, LengthType.Points)
        End Function
        Friend Shared Function FromPercentage(ByVal pPercentage As Double) As CssStyleMaxHeightProperty
            Return New CssStyleMaxHeightProperty(pPercentage, LengthType.Percentage)
        End Function
        Friend Shared Function FromViewPointPercentage(ByVal pPercentage As Double) As CssStyleMaxHeightProperty
            ' Uses the height-based viewport unit, whereas the max-width class uses the
            ' width-based one for the same factory name.
            Return New CssStyleMaxHeightProperty(pPercentage, LengthType.ViewPortHeightPercentage)
        End Function
        Friend Shared Function FromAuto() As CssStyleMaxHeightProperty
            ' Auto has no magnitude, so Double.MinValue only fills the value slot; the Auto length
            ' type is what sets this instance apart from a real length.
            Return New CssStyleMaxHeightProperty(Double.MinValue, LengthType.Auto)
        End Function
#End Region

    End Class ' CssStyleMaxHeightProperty

End Namespace
