Namespace Web

    ''' <summary>
    ''' A text-decoration style value property.
    ''' </summary>
    Friend Class CssStyleTextDecorationProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        Private _Name As String = "text-decoration"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing a text decoration value.
        ''' </summary>
        ''' <param name="pText">The actual text value e.g. none, overline, underline, line-through.</param>
        Private Sub New(ByVal pText As String)
            ' Only none and underline can be built, even though the parameter note lists other
            ' values.
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        ''' <summary>
        ''' "none" clears this element's own decoration, such as a link's default underline. It
        ''' cannot cancel a decoration drawn by an ancestor.
        ''' </summary>
        Friend Shared Function FromNone() As CssStyleTextDecorationProperty
            Return New CssStyleTextDecorationProperty("none")
        End Function
        Friend Shared Function FromUnderline() As CssStyleTextDecorationProperty
            Return New CssStyleTextDecorationProperty("underline")
        End Function
#End Region

    End Class ' CssStyleTextDecorationProperty

End Namespace
