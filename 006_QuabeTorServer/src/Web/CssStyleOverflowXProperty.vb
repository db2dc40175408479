Namespace Web

    ''' <summary>
    ''' An overflow style value property.
    ''' </summary>
    Friend Class CssStyleOverflowXProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        Private _Name As String = "overflow-x"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing an overflow value.
        ''' </summary>
        ''' <param name="pText">The text value.</param>
        Private Sub New(ByVal pText As String)
            ' Setting only this axis to a non-visible value makes a visible value on the vertical
            ' axis compute to auto.
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        ''' <summary>
        ''' "auto" shows a horizontal scrollbar only on overflow. "hidden" clips without any way to
        ''' scroll by hand.
        ''' </summary>
        Friend Shared Function FromAuto() As CssStyleOverflowXProperty
            Return New CssStyleOverflowXProperty("auto")
        End Function
        Friend Shared Function FromHidden() As CssStyleOverflowXProperty
            Return New CssStyleOverflowXProperty("hidden")
        End Function
        Friend Shared Function FromScroll() As CssStyleOverflowXProperty
            Return New CssStyleOverflowXProperty("scroll")
        End Function
#End Region

    End Class ' CssStyleOverflowXProperty

End Namespace
