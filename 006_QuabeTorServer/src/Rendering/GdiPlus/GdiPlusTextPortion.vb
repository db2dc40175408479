Namespace Rendering.GdiPlus

  ''' <summary>
  ''' A run of text drawn with one combination of bold and italic.
  ''' </summary>
  Friend Class GdiPlusTextPortion

#Region " Declarations "

    Private mvarText As String
    Private mvarBold As Boolean
    Private mvarItalic As Boolean

#End Region 'Declarations

#Region " Class Implementation "

#Region " Construction/Destruction "

    Sub New()

      MyBase.New()

      ' Text starts as an empty string rather than Nothing, so GdiPlusTextLine.Parse can append to
      ' it and GetWords can split it.
      Me.Text = String.Empty
      Me.Bold = False
      Me.Italic = False

    End Sub

#End Region 'Construction/Destruction

#Region " Properties "

    Friend Property Text As String
      Get
        Return mvarText
      End Get
      Set(ByVal Value As String)
        mvarText = Value
      End Set
    End Property

    Friend Property Bold As Boolean
      Get
        Return mvarBold
      End Get
      Set(ByVal Value As Boolean)
        mvarBold = Value
      End Set
    End Property

    Friend Property Italic As Boolean
      Get
        Return mvarItalic
      End Get
      Set(ByVal Value As Boolean)
        mvarItalic = Value
      End Set
    End Property

    ''' <summary>
    ''' Flags are combined, so a portion that is both bold and italic yields Bold Or Italic.
    ''' </summary>
    Friend ReadOnly Property Style As System.Drawing.FontStyle
      Get
        Dim lFontStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular

        If Me.Bold Then
          lFontStyle = lFontStyle Or System.Drawing.FontStyle.Bold
        End If

        If Me.Italic Then
          lFontStyle = lFontStyle Or System.Drawing.FontStyle.Italic
        End If

        Return lFontStyle
      End Get
    End Property

#End Region 'Properties

#Region " Methods "

    ''' <summary>
    ''' Gets a clone of this instance.
    ''' </summary>
    ''' <returns>A clone of this instance.</returns>
    Friend Function GetClone() As GdiPlusTextPortion

      GetClone = New GdiPlusTextPortion() With
      {
        .Text = Me.Text,
        .Bold = Me.Bold,
        .Italic = Me.Italic
      }

    End Function

    ''' <summary>
    ''' Gets a font representing the styles of this instance based on the given font.
    ''' </summary>
    ''' <param name="pBaseFont">The font on which to base the new font.</param>
    ''' <returns>A font representing the styles of this instance based on the given font.</returns>
    Friend Function GetFont(pBaseFont As Font) As Font

      ' Returns a new Font that the caller owns and must dispose. pBaseFont itself is left
      ' unchanged.
      Return New Font(pBaseFont, Me.Style)

    End Function

    ''' <summary>
    ''' Gets the words of the text of this portion, separated by spaces.
    ''' </summary>
    Friend Function GetWords() As IEnumerable(Of String)

      ' Splits on each single space, so "a  b" gives "a", "" and "b", and an empty text gives one
      ' empty word.
      Return Me.Text.Split(CChar(Space(1)))

    End Function

#End Region 'methods

#End Region 'Class Implementation

  End Class

End Namespace
