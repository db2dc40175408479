Namespace Ui
''' <summary>
''' Base of the designer's forms: holds the form's DpiContext and runs PerformLayouting once the
''' form is initialized and whenever it is resized.
''' </summary>
Friend Class BaseForm
    Inherits Form

    Friend ReadOnly Property DpiContext As DpiContext

    Protected Property IsInitialized As Boolean = False

    Public Sub New()
        MyBase.New()
        Me._DpiContext = New DpiContext(Me)
    End Sub

    ''' <summary>
    ''' The DPI of the screen the form is on.
    ''' </summary>
    Friend Shadows ReadOnly Property DeviceDpi As Integer
        Get
            Using lGraphics As Graphics = Me.CreateGraphics()
                Return CInt(lGraphics.DpiX)
            End Using
        End Get
    End Property

    Friend Overridable Sub Initialize()
        Me.Font = FontManager.GetNormalUiFont(9, FontStyle.Regular)
        If UiSupporter.ThemeIcon IsNot Nothing Then Me.Icon = UiSupporter.ThemeIcon
        Me.IsInitialized = True
        Me.PerformLayouting()
    End Sub

    Friend Overridable Sub PerformLayouting()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        If Me.IsInitialized Then Me.PerformLayouting()
    End Sub

End Class
End Namespace
