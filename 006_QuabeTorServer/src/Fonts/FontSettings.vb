' Holds a font name and bold flag, both fixed at construction, as returned by the font evaluation
' methods.
Namespace Fonts
	Friend Class FontSettings

#Region "Construction and Destruction"

		Friend Sub New(pName As String, pBold As Boolean)
			Me.Name = pName
			Me.Bold = pBold
		End Sub

#End Region

#Region "Properties"

		Friend ReadOnly Property Name As String = String.Empty

		Friend ReadOnly Property Bold As Boolean = False

#End Region

#Region "Methods"

#End Region

	End Class
End Namespace
