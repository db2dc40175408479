Namespace Web

    ''' <summary>
    ''' A position style property.
    ''' </summary>
    Friend Class CssStylePositionProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        Private _Name As String = "position"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing a position value e.g. static, absolute, relative.
        ''' </summary>
        ''' <param name="pText">The actual text value.</param>
        Private Sub New(ByVal pText As String)
            ' The constructor is private, so the value is always static, absolute or relative.
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        ''' <summary>
        ''' "static" is the CSS default and makes offsets such as CssStyleTopProperty have no
        ''' effect.
        ''' </summary>
        Friend Shared Function FromStatic() As CssStylePositionProperty
            Return New CssStylePositionProperty("static")
        End Function
        ''' <summary>
        ''' "absolute" places the element against its nearest non-static ancestor, so a parent
        ''' usually needs relative.
        ''' </summary>
        Friend Shared Function FromAbsolute() As CssStylePositionProperty
            Return New CssStylePositionProperty("absolute")
        End Function
        Friend Shared Function FromRelative() As CssStylePositionProperty
            Return New CssStylePositionProperty("relative")
        End Function
#End Region

    End Class ' CssStylePositionProperty

End Namespace
