Namespace Web

    ''' <summary>
    ''' A border-left-width style property.
    ''' </summary>
    Friend Class CssStyleBorderLeftWidthProperty
        Inherits CssStyleLengthValueProperty

#Region "Properties"
        Private _Name As String = "border-left-width"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new border-left-width style property for a length value.
        ''' </summary>
        ''' <param name="pValue">The length.</param>
        ''' <param name="pType">The type of length value</param>
        Protected Sub New(ByVal pValue As Integer, ByVal pType As LengthType)
            MyBase.New(pValue, pType)
        End Sub ' New
#End Region

#Region "Shared methods"
        ''' <summary>
        ''' The keywords are stored as fixed pixel lengths of 1, 3 and 5, not as thin, medium and
        ''' thick. The output therefore does not follow the browser's own keyword widths.
        ''' </summary>
        Friend Shared Function FromThin() As CssStyleBorderLeftWidthProperty
            Return FromPixels(1)
        End Function
        Friend Shared Function FromMedium() As CssStyleBorderLeftWidthProperty
            Return FromPixels(3)
        End Function
        Friend Shared Function FromThick() As CssStyleBorderLeftWidthProperty
            Return FromPixels(5)
        End Function
        ''' <summary>
        ''' Only whole pixels can be given here, and no range check is made on the value.
        ''' </summary>
        Friend Shared Function FromPixels(ByVal pPixels As Integer) As CssStyleBorderLeftWidthProperty
            Return New CssStyleBorderLeftWidthProperty(pPixels, LengthType.Pixels)
        End Function
#End Region

    End Class ' CssStyleBorderLeftWidthProperty

End Namespace
