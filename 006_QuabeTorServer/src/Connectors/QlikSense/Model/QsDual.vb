' Pairs a number with its text form, using NaN to mean that there is no number. IsNumeric and
' ToString both rely on that convention.
Namespace Connectors.QlikSense.Model
  Friend Class QsDual

#Region "Instance Variables"

    Private _Number As Double = Double.NaN
    Private _Text As String = String.Empty

#End Region

#Region "Instance Properties"

    Friend ReadOnly Property Number As Double
      Get
        Return _Number
      End Get
    End Property

    Friend ReadOnly Property Text As String
      Get
        Return _Text
      End Get
    End Property

    Friend ReadOnly Property IsNumeric As Boolean
      Get
        Return Not Double.IsNaN(Me.Number)
      End Get
    End Property

#End Region

#Region "Constructors"

    Friend Sub New(ByVal pNumber As Double, ByVal pText As String)

      _Number = pNumber
      _Text = pText

    End Sub

    Friend Sub New(ByVal pText As String)

      Me.New(Double.NaN, pText)

    End Sub

    Friend Sub New(ByVal pNumber As Double)

      ' The text comes from Double.ToString under the current culture, so 1.5 may read "1,5".
      Me.New(pNumber, pNumber.ToString)

    End Sub

#End Region

#Region "Instance Methods (Public, non-shared)"

    Public Overrides Function ToString() As String

      ' Empty text falls back to the number, so (NaN, "") prints "NaN".
      Return If(Me.Text = String.Empty, Me.Number.ToString, Me.Text)

    End Function

#End Region

  End Class
End Namespace
