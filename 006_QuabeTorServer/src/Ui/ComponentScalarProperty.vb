' Holds one value of a component. When the value really changes during a UI request, it records
' the owner, and optionally the owner's parent, as updated. A one-shot flag lets a caller change
' the value once without that record.
Imports QuabeTor.Server.Data

Namespace Ui
	Friend Class ComponentScalarProperty(Of T)

		#Region "Private - Members"

		Private m_Value As T = Nothing

		#End Region

		#Region "Private - Properties"

		Private ReadOnly Property Owner As Component = Nothing
		Private ReadOnly Property UpdateParent As Boolean = False

		#End Region

		#Region "Friend - Properties"

		Friend Property Value As T
			Get
				Return Me.m_Value
			End Get
			Set(value As T)
				' The flag is read and cleared before the equality check, so the next assignment
				' uses it up even if that assignment changes nothing.
				Dim SupressComponentUpdateOnNextValueChange = Me.SuppressComponentUpdateOnNextValueChange
				Me.SuppressComponentUpdateOnNextValueChange = False

				If DataSupporter.AreEqual(value, Me.m_Value) Then Return
				Me.m_Value = value

				If SupressComponentUpdateOnNextValueChange Then Return
				' Outside a UI request the new value is still stored, but nothing is recorded.
				If Not Services.UiServiceRequestContext.DoesExist Then Return

				Services.UiServiceRequestContext.UpdatedComponents.Add(Me.Owner)
				If Me.UpdateParent AndAlso Me.Owner.Parent IsNot Nothing Then Services.UiServiceRequestContext.UpdatedComponents.Add(Me.Owner.Parent)
			End Set
		End Property

		Friend Property SuppressComponentUpdateOnNextValueChange As Boolean = False

		#End Region

		#Region "(Constructors)"

		Friend Sub New(pOwner As Component, pInitialValue As T)
			Me.New(pOwner, pInitialValue, False)
		End Sub

		Friend Sub New(pOwner As Component, pInitialValue As T, pUpdateParent As Boolean)
			Me.Owner = pOwner
			' Value is assigned before UpdateParent is set, so the initial value never marks the
			' parent, even when pUpdateParent is True.
			Me.Value = pInitialValue
			Me.UpdateParent = pUpdateParent
		End Sub

		#End Region

	End Class

End Namespace
