Namespace Platform.Windows

    ''' <summary>
    ''' <para>Defines the coordinates of the upper-left and lower-right corners of a rectangle.</para>
    ''' </summary>
    ''' <remarks></remarks>
    Friend Structure Win32Rectangle

#Region "Properties"

        ''' <summary>
        ''' Declaration order is kept as it is, because the structure is passed to native code by
        ''' reference and filled field by field.
        ''' </summary>
        Private ReadOnly Property X As Integer

        Private ReadOnly Property Y As Integer

        Private ReadOnly Property Width As Integer

        Private ReadOnly Property Height As Integer

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Win32Rectangle"/>.
        ''' </summary>
        ''' <param name="pX">Specifies the x-coordinate of the upper-left corner.</param>
        ''' <param name="pY">Specifies the y-coordinate of the upper-left corner.</param>
        ''' <param name="pX2">Specifies the x-coordinate of the lower-right corner.</param>
        ''' <param name="pY2">Specifies the y-coordinate of the lower-right corner.</param>
        ''' <remarks></remarks>
        Friend Sub New(pX As Integer, pY As Integer, pX2 As Integer, pY2 As Integer)

            ' The corners are stored as they are, matching the native layout. Example: corners
            ' (10, 20) and (110, 70) later give width 100 and height 50.
            Me.X = pX
            Me.Y = pY
            Me.Width = pX2
            Me.Height = pY2

        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Turns the stored left, top, right and bottom edges into a rectangle with a size.
        ''' </summary>
        Friend Function ToRectangle() As System.Drawing.Rectangle

            Return System.Drawing.Rectangle.FromLTRB(Me.X, Me.Y, Me.Width, Me.Height)

        End Function

#End Region

    End Structure

End Namespace
