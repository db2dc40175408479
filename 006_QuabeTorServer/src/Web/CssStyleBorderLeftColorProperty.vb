Imports System.Drawing
Imports System.Web.UI.WebControls

Namespace Web

    ''' <summary>
    ''' A border-left-color style value property.
    ''' </summary>
    Friend Class CssStyleBorderLeftColorProperty
        Inherits CssStyleColorValueProperty

#Region "Properties"
        Private _Name As String = "border-left-color"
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
        ''' The top byte of pArgb is alpha. &amp;HFFFF0000 gives opaque red, but &amp;HFF0000 has
        ''' alpha zero and draws nothing.
        ''' </summary>
        Friend Shared Function FromArgb(ByVal pArgb As Integer) As CssStyleBorderLeftColorProperty
            Return FromColor(Color.FromArgb(pArgb))
        End Function
        Friend Shared Function FromColor(ByVal pColor As Color) As CssStyleBorderLeftColorProperty
            Return New CssStyleBorderLeftColorProperty(pColor)
        End Function
#End Region

    End Class ' CssStyleBorderLeftColorProperty

End Namespace
