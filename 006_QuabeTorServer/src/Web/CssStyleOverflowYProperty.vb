Namespace Web

    ''' <summary>
    ''' An overflow style value property.
    ''' </summary>
    Friend Class CssStyleOverflowYProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        Private _Name As String = "overflow-y"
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
            ' If only one axis is set to a non-visible value, browsers compute a visible value on
            ' the other axis as auto.
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        ''' <summary>
        ''' "auto" adds a scrollbar only when content overflows. "scroll" always reserves one, even
        ''' for short content.
        ''' </summary>
        Friend Shared Function FromAuto() As CssStyleOverflowYProperty
            Return New CssStyleOverflowYProperty("auto")
        End Function
        Friend Shared Function FromHidden() As CssStyleOverflowYProperty
            Return New CssStyleOverflowYProperty("hidden")
        End Function
        Friend Shared Function FromScroll() As CssStyleOverflowYProperty
            Return New CssStyleOverflowYProperty("scroll")
        End Function
#End Region

    End Class ' CssStyleOverflowYProperty

End Namespace
