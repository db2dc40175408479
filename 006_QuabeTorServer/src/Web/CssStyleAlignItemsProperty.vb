Imports QuabeTor.Server.Data

Namespace Web

    ''' <summary>
    ''' An text style value property.
    ''' </summary>
    Friend Class CssStyleAlignItemsProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        Private _Name As String = "align-items"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing an align-items value.
        ''' </summary>
        ''' <param name="pText">The text value.</param>
        Private Sub New(ByVal pText As String)
            ' Only the three factories create instances, so the value is always flex-start, center
            ' or flex-end.
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        ''' <summary>
        ''' These values act on the cross axis and take effect only when the element is a flex or
        ''' grid container.
        ''' </summary>
        Friend Shared Function FromFlexStart() As CssStyleAlignItemsProperty
            Return New CssStyleAlignItemsProperty("flex-start")
        End Function
        Friend Shared Function FromCenter() As CssStyleAlignItemsProperty
            Return New CssStyleAlignItemsProperty("center")
        End Function
        Friend Shared Function FromFlexEnd() As CssStyleAlignItemsProperty
            Return New CssStyleAlignItemsProperty("flex-end")
        End Function
#End Region

    End Class 'CssStyleAlignItemsProperty

End Namespace
