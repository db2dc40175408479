Imports System.Drawing
Imports System.Web.UI.WebControls

Namespace Web

    ''' <summary>
    ''' A border-top-color style value property.
    ''' </summary>
    Friend Class CssStyleBorderTopColorProperty
        Inherits CssStyleColorValueProperty

#Region "Properties"
        Private _Name As String = "border-top-color"
        Friend Overrides ReadOnly Property Name As String
            Get
                Return Me._Name
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new CSS style property containing a color value.
        ''' </summary>
        ''' <param name="pColor">The color.</param>
        Protected Sub New(ByVal pColor As Color)
            ' Protected rather than private, so subclasses can also construct it with their own
            ' color.
            MyBase.New(pColor)
        End Sub ' New
#End Region

#Region "Shared methods"
        ''' <summary>
        ''' Color.FromArgb(Integer) reads the top byte as alpha. &amp;HFF0000FF is opaque blue,
        ''' while &amp;H0000FF is fully transparent blue.
        ''' </summary>
        Friend Shared Function FromArgb(ByVal pArgb As Integer) As CssStyleBorderTopColorProperty
            Return FromColor(Color.FromArgb(pArgb))
        End Function
        Friend Shared Function FromColor(ByVal pColor As Color) As CssStyleBorderTopColorProperty
            Return New CssStyleBorderTopColorProperty(pColor)
        End Function
#End Region

    End Class ' CssStyleBorderTopColorProperty

End Namespace
