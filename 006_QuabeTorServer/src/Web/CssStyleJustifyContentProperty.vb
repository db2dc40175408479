Imports QuabeTor.Server.Data

Namespace Web

    ''' <summary>
    ''' An text style value property.
    ''' </summary>
    Friend Class CssStyleJustifyContentProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        Private _Name As String = "justify-content"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing a justify-content value.
        ''' </summary>
        ''' <param name="pText">The text value.</param>
        Private Sub New(ByVal pText As String)
            ' The constructor is private, so the value is always flex-start, center or flex-end.
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        ''' <summary>
        ''' Acts along the main axis of a flex container. Combined with align-items center, a child
        ''' is centered both ways.
        ''' </summary>
        Friend Shared Function FromFlexStart() As CssStyleJustifyContentProperty
            Return New CssStyleJustifyContentProperty("flex-start")
        End Function
        Friend Shared Function FromCenter() As CssStyleJustifyContentProperty
            Return New CssStyleJustifyContentProperty("center")
        End Function
        Friend Shared Function FromFlexEnd() As CssStyleJustifyContentProperty
            Return New CssStyleJustifyContentProperty("flex-end")
        End Function
#End Region

    End Class 'CssStyleJustifyContentProperty

End Namespace
