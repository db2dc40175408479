Imports QuabeTor.Server.Data

Namespace Web

    ''' <summary>
    ''' An text style value property.
    ''' </summary>
    Friend Class CssStyleFlexWrapProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        Private _Name As String = "flex-wrap"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing a flex-wrap value.
        ''' </summary>
        ''' <param name="pText">The text value.</param>
        Private Sub New(ByVal pText As String)
            ' Only the two factories create instances, so the value is always nowrap or wrap.
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        ''' <summary>
        ''' "nowrap" is the CSS initial value. Writing it only matters to override a wrap set
        ''' elsewhere.
        ''' </summary>
        Friend Shared Function FromNoWrap() As CssStyleFlexWrapProperty
            Return New CssStyleFlexWrapProperty("nowrap")
        End Function
        Friend Shared Function FromWrap() As CssStyleFlexWrapProperty
            Return New CssStyleFlexWrapProperty("wrap")
        End Function
#End Region

    End Class 'CssStyleFlexWrapProperty

End Namespace
