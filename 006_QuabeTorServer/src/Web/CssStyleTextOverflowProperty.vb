Namespace Web

    ''' <summary>
    ''' An text-overflow style value property.
    ''' </summary>
    Friend Class CssStyleTextOverflowProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        Private _Name As String = "text-overflow"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing a text overflow value.
        ''' </summary>
        ''' <param name="pText">The text value.</param>
        Private Sub New(ByVal pText As String)
            ' The constructor is private, so the value is always clip or ellipsis.
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        Friend Shared Function FromClip() As CssStyleTextOverflowProperty
            Return New CssStyleTextOverflowProperty("clip")
        End Function
        ''' <summary>
        ''' An ellipsis appears only when the text does not wrap and overflow is not visible. Pair
        ''' it with white-space nowrap and overflow-x hidden.
        ''' </summary>
        Friend Shared Function FromEllipsis() As CssStyleTextOverflowProperty
            Return New CssStyleTextOverflowProperty("ellipsis")
        End Function
#End Region

    End Class ' CssStyleTextOverflowProperty

End Namespace
