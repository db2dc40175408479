Namespace Web

    ''' <summary>
    ''' A cursor style property.
    ''' </summary>
    Friend Class CssStyleCursorProperty
        Inherits CssStyleTextValueProperty

#Region "Properties"
        Private _Name As String = "cursor"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing a cursor style value.
        ''' </summary>
        ''' <param name="pText">The text value.</param>
        Private Sub New(ByVal pText As String)
            ' Private constructor. FromValue is the only way in, and it passes any text through
            ' unchecked, so an invalid cursor name reaches the output as given.
            MyBase.New(pText)
        End Sub ' New
#End Region

#Region "Shared methods"
        Friend Shared Function FromValue(ByVal pValue As String) As CssStyleCursorProperty
            Return New CssStyleCursorProperty(pValue)
        End Function
        ''' <summary>
        ''' Cursor is an inherited property, so "unset" acts as inherit and takes the parent's
        ''' cursor.
        ''' </summary>
        Friend Shared Function FromUnset() As CssStyleCursorProperty
            Return FromValue("unset")
        End Function
        Friend Shared Function FromDefault() As CssStyleCursorProperty
            Return FromValue("default")
        End Function
        Friend Shared Function FromPointer() As CssStyleCursorProperty
            Return FromValue("pointer")
        End Function
#End Region

    End Class ' CssStyleCursorProperty

End Namespace
