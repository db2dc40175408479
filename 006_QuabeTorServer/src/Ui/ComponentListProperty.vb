' Observable list that adds its owning component to the current UI request's updated components
' whenever its content changes, so editing the list marks the owner for refresh.
Namespace Ui
	Friend Class ComponentListProperty(Of T)
		Inherits Collections.ObservableList(Of T)

		#Region "Private - Properties"

		Private ReadOnly Property Owner As Component = Nothing

		#End Region

		#Region "(Constructors)"

		Friend Sub New(pOwner As Component)
			Me.Owner = pOwner

			AddHandler Me.ContentChanged, AddressOf Me.ComponentListProperty_ContentChanged
		End Sub

		#End Region

		#Region "(Methods)"

		Private Sub ComponentListProperty_ContentChanged()
			Services.UiServiceRequestContext.UpdatedComponents.Add(Me.Owner)
		End Sub

		#End Region

	End Class

End Namespace
