Namespace Web

    Friend MustInherit Class CssStyleDoubleValueProperty
        Inherits CssStyleProperty

#Region "Properties"
        ''' <summary>
        ''' The constructor always overwrites this, so Double.MinValue is never seen through Value.
        ''' </summary>
        Private _Value As Double = Double.MinValue
        Friend ReadOnly Property Value As Double
            Get
                Return Me._Value
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a double CSS style property.
        ''' </summary>
        ''' <param name="pValue">The value.</param>
        Protected Sub New(ByVal pValue As Double)
            MyBase.New()
            Me._Value = pValue
        End Sub ' New
#End Region

    End Class 'CssStyleDoubleValueProperty

End Namespace
