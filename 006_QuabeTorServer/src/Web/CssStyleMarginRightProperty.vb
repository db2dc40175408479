Namespace Web

    ''' <summary>
    ''' A margin-right style property.
    ''' </summary>
    Friend Class CssStyleMarginRightProperty
        Inherits CssStyleLengthValueProperty

#Region "Properties"
        Private _Name As String = "margin-right"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new margin-right style property for a length value.
        ''' </summary>
        ''' <param name="pValue">The length.</param>
        ''' <param name="pType">The type of length value</param>
        Protected Sub New(ByVal pValue As Integer, ByVal pType As LengthType)
            ' Protected, so only FromPixels and subclasses create instances.
            MyBase.New(pValue, pType)
        End Sub ' New
#End Region

#Region "Shared methods"
        ''' <summary>
        ''' Only whole-pixel margins can be built. A negative value passes through unchecked and
        ''' pulls the element to the right.
        ''' </summary>
        Friend Shared Function FromPixels(ByVal pPixels As Integer) As CssStyleMarginRightProperty
            Return New CssStyleMarginRightProperty(pPixels, LengthType.Pixels)
        End Function
#End Region

    End Class ' CssStyleMarginRightProperty

End Namespace
