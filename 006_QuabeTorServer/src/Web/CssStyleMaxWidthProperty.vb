' Represents the CSS max-width declaration as a length: a Double magnitude together with the
' LengthType unit selected by the factory called. Because the constructor is protected, instances
' come from the shared factories for pixels, points, percentage, viewport-width percentage or
' auto.
Namespace Web

    ''' <summary>
    ''' A max-width style property.
    ''' </summary>
    Friend Class CssStyleMaxWidthProperty
        Inherits CssStyleLengthValueProperty

#Region "Properties"
        Private _Name As String = "max-width"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new max-width style property for a length value.
        ''' </summary>
        ''' <param name="pValue">The length.</param>
        ''' <param name="pLength">The type of length value</param>
        Protected Sub New(ByVal pValue As Double, ByVal pLength As LengthType)
            ' The value and unit are stored by the length base class as passed; this class only
            ' contributes the property name.
            MyBase.New(pValue, pLength)
        End Sub ' New
#End Region

#Region "Shared methods"
        Friend Shared Function FromPixels(ByVal pPixels As Double) As CssStyleMaxWidthProperty
            Return New CssStyleMaxWidthProperty(pPixels, LengthType.Pixels)
        End Function
        Friend Shared Function FromPoints(ByVal pPoints As Double) As CssStyleMaxWidthProperty
            Return New CssStyleMaxWidthProperty(pPoints, LengthType.Points)
        End Function
        Friend Shared Function FromPercentage(ByVal pPercentage As Double) As CssStyleMaxWidthProperty
            Return New CssStyleMaxWidthProperty(pPercentage, LengthType.Percentage)
        End Function
        Friend Shared Function FromViewPointPercentage(ByVal pPercentage As Double) As CssStyleMaxWidthProperty
            ' Pairs the percentage with the width-based viewport unit, while the max-height class
            ' uses the height-based unit under the same factory name.
            Return New CssStyleMaxWidthProperty(pPercentage, LengthType.ViewPortWidthPercentage)
        End Function
        Friend Shared Function FromAuto() As CssStyleMaxWidthProperty
            ' Auto carries no magnitude, so Double.MinValue is only a filler for the value; the
            ' Auto length type is what marks this instance.
            Return New CssStyleMaxWidthProperty(Double.MinValue, LengthType.Auto)
        End Function
#End Region

    End Class ' CssStyleMaxWidthProperty

End Namespace
