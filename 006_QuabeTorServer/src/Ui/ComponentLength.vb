' Immutable length of a component, pairing a kind (automatic, absolute or relative) with a number.
' Instances can only be made through the three shared factory functions, because the constructor
' is private.
Namespace Ui
	Friend Class ComponentLength

		#Region "Friend - Properties"

		Friend ReadOnly Property Type As ComponentLengthType = ComponentLengthType.Absolute
		Friend ReadOnly Property Value As Double = Double.MinValue

		#End Region

		#Region "(Constructors)"

		Private Sub New(pType As ComponentLengthType, pValue As Double)
			Me.Type = pType
			Me.Value = pValue
		End Sub

		#End Region

		#Region "(Methods)"

		Friend Shared Function FromAutomatic() As ComponentLength
			' Automatic lengths carry Double.MinValue as their number, the same value the property
			' initializer uses.
			Return New ComponentLength(ComponentLengthType.Automatic, Double.MinValue)
		End Function

		Friend Shared Function FromAbsolute(pLength As Double) As ComponentLength
			Return New ComponentLength(ComponentLengthType.Absolute, pLength)
		End Function

		''' <summary>
		''' The percentage is stored as given, so FromPercentage(100) holds 100, not 1.0.
		''' </summary>
		Friend Shared Function FromPercentage(pPercentage As Double) As ComponentLength
			Return New ComponentLength(ComponentLengthType.Relative, pPercentage)
		End Function

		#End Region

	End Class

End Namespace
