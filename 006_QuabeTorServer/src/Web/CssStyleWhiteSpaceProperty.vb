Namespace Web

    ''' <summary>
    ''' A white-space style value property.
    ''' </summary>
    Friend Class CssStyleWhiteSpaceProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        Private _Name As String = "white-space"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing a white-space value.
        ''' </summary>
        ''' <param name="pText">The text value.</param>
        Private Sub New(ByVal pText As String)
            ' The constructor is private, so the value is always normal or nowrap.
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        Friend Shared Function FromNormal() As CssStyleWhiteSpaceProperty
            Return New CssStyleWhiteSpaceProperty("normal")
        End Function
        ''' <summary>
        ''' Produces "nowrap" despite the method name. It keeps text on one line, which
        ''' text-overflow ellipsis needs.
        ''' </summary>
        Friend Shared Function FromNowWrap() As CssStyleWhiteSpaceProperty
            Return New CssStyleWhiteSpaceProperty("nowrap")
        End Function
#End Region

    End Class ' CssStyleWhiteSpaceProperty

End Namespace
