Namespace Web

    ''' <summary>
    ''' A top style property.
    ''' </summary>
    Friend Class CssStyleTopProperty
        Inherits CssStyleLengthValueProperty

#Region "Properties"
        Private _Name As String = "top"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new top style property for a length value.
        ''' </summary>
        ''' <param name="pValue">The length.</param>
        ''' <param name="pLength">The type of length value</param>
        Protected Sub New(ByVal pValue As Double, ByVal pLength As LengthType)
            ' Protected, so only the factories below and subclasses create instances. No viewport
            ' unit is offered for top.
            MyBase.New(pValue, pLength)
        End Sub ' New
#End Region

#Region "Shared methods"
        ''' <summary>
        ''' Offsets take effect only when position is not static. With
        ''' CssStylePositionProperty.FromStatic they are ignored.
        ''' </summary>
        Friend Shared Function FromPixels(ByVal pPixels As Double) As CssStyleTopProperty
            Return New CssStyleTopProperty(pPixels, LengthType.Pixels)
        End Function
        Friend Shared Function FromPoints(ByVal pPoints As Double) As CssStyleTopProperty
            Return New CssStyleTopProperty(pPoints, LengthType.Points)
        End Function
        ''' <summary>
        ''' A percentage is taken of the containing block's height, so 50 places the top edge
        ''' halfway down it.
        ''' </summary>
        Friend Shared Function FromPercentage(ByVal pPercentage As Double) As CssStyleTopProperty
            Return New CssStyleTopProperty(pPercentage, LengthType.Percentage)
        End Function
        Friend Shared Function FromAuto() As CssStyleTopProperty
            ' Double.MinValue only fills the value slot for auto, and the unit type carries the
            ' meaning.
            Return New CssStyleTopProperty(Double.MinValue, LengthType.Auto)
        End Function
#End Region

    End Class ' CssStyleTopProperty

End Namespace
