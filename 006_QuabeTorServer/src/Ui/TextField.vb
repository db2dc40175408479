' Wraps one TextInput in an InputField. It forwards the input's text, font, alignment, read-only,
' obscuring and script-handler settings, and it relays the input's change, Enter key and
' focus-loss events as the field's own. Multiline is the one setting that goes beyond forwarding,
' because it also resizes the input.
Namespace Ui
Friend Class TextField
	Inherits InputField

	Friend Event OnChange()
	Friend Event OnEnterKeyPressed()
	Friend Event LostFocus()

#Region "Properties"

	Private ReadOnly Property Input As TextInput
		Get
			' The constructor supplies a TextInput as the only component, so this cast of the
			' first component matches it.
			Return FieldComponents.First.CastAs(Of TextInput)
		End Get
	End Property

	Friend Property FontType As UiFontType
		Get
			Return Input.FontType
		End Get
		Set
			Input.FontType = Value

		End Set
	End Property

	Friend Property Multiline As Boolean
		Get
			Return Input.Multiline
		End Get
		Set
			Input.Multiline = Value

			' A multiline input fills the full available height, while a single-line input falls
			' back to automatic height.
			If Value Then
				Input.Height = ComponentLength.FromPercentage(100)

			Else
				Input.Height = ComponentLength.FromAutomatic

			End If

		End Set
	End Property

	Friend Property HorizontalAlignment As HorizontalTextAlignment
		Get
			Return Input.HorizontalAlignment
		End Get
		Set
			Input.HorizontalAlignment = Value

		End Set
	End Property

	Friend Property Text As String
		Get
			Return Input.Text
		End Get
		Set
			Input.Text = Value

		End Set
	End Property

	Friend Property IsReadOnly As Boolean
		Get
			Return Input.IsReadOnly
		End Get
		Set
			Input.IsReadOnly = Value

		End Set
	End Property

	Friend Property ObscureText As Boolean
		Get
			Return Input.ObscureText
		End Get
		Set
			Input.ObscureText = Value

		End Set
	End Property

	Friend Property OnInputJavaScriptEventHandler As String
		Get
			Return Input.OnInputJavaScriptEventHandler
		End Get
		Set
			Input.OnInputJavaScriptEventHandler = Value

		End Set
	End Property

#End Region

#Region "Constructors"

	Friend Sub New(pTitle As String)

		MyBase.New(pTitle, New TextInput)

		' Each lambda re-raises the matching input event, so subscribers to the field never need a
		' reference to the inner input.
		AddHandler Input.OnChange, Sub() RaiseEvent OnChange()

		AddHandler Input.OnEnterKeyPressed, Sub() RaiseEvent OnEnterKeyPressed()

		AddHandler Input.LostFocus, Sub() RaiseEvent LostFocus()

	End Sub

#End Region

End Class
End Namespace
