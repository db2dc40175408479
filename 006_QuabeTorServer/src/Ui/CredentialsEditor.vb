' Entity editor for a credentials record, with a type drop-down, a username box and a masked
' password box. The constructor builds the fields through Initialize and then fills the drop-down
' with the allowed types. LoadEntityIntoUserInterface copies the entity into the fields, and
' WriteEntityFromUserInterface copies them back. Along the way the password is converted between
' its encrypted form and plain text.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities

Namespace Ui
	Friend Class CredentialsEditor
		Inherits EntityEditor(Of Persistency.Entities.Credentials)

		#Region "Private - Properties"

		Private ReadOnly Property TypeField As DropDownField = New DropDownField("[@Core.Ui.CredentialsEditor.TypeField.Title@]")
		Private ReadOnly Property UsernameField As TextField = New TextField("[@Core.Ui.CredentialsEditor.UsernameField.Title@]")
		Private ReadOnly Property PasswordField As TextField = New TextField("[@Core.Ui.CredentialsEditor.PasswordField.Title@]")

		#End Region

		#Region "Friend - Properties"

		''' <summary>
		''' The getter reads only the type field, but the setter keeps all three fields in step, so
		''' they agree unless changed one by one.
		''' </summary>
		Friend Property Enabled As Boolean
			Get
				Return Me.TypeField.Enabled
			End Get
			Set(value As Boolean)
				Me.TypeField.Enabled = value
				Me.UsernameField.Enabled = value
				Me.PasswordField.Enabled = value
			End Set
		End Property

		''' <summary>
		''' Write-only: assigning a new set of allowed types repopulates the drop-down through
		''' ReloadTypes.
		''' </summary>
		Friend WriteOnly Property AllowedTypes As IEnumerable(Of Persistency.Entities.Credentials.CredentialsType)
			Set(value As IEnumerable(Of Persistency.Entities.Credentials.CredentialsType))
				Me.ReloadTypes(value)
			End Set
		End Property

		#End Region

		#Region "(Constructors)"

		Friend Sub New(ParamArray pAllowedTypes As Persistency.Entities.Credentials.CredentialsType())
			Me.Initialize()

			Me.ReloadTypes(pAllowedTypes)
		End Sub

		#End Region

		#Region "(Methods)"

		Protected Overrides Sub Initialize()
			MyBase.Initialize()

			' Scrolling is switched off and the width is set to the full parent before the three
			' fields are added in display order.
			Me.VerticalScrollingType = ControlScrollingType.Never

			Me.Width = ComponentLength.FromPercentage(100)
			With Me.ChildComponents
				.Add(Me.TypeField)
				.Add(Me.UsernameField)
				Me.PasswordField.ObscureText = True
				.Add(Me.PasswordField)
			End With
		End Sub

		Private Sub ReloadTypes(pTypes As IEnumerable(Of Persistency.Entities.Credentials.CredentialsType))
			Me.TypeField.PopulateSelectedEnumValues(pTypes.ToArray)
		End Sub

		Protected Overrides Sub LoadEntityIntoUserInterface()
			Me.TypeField.SelectItemByTag(Me.Entity.Type)
			Me.UsernameField.Text = Me.Entity.Username
			Me.PasswordField.Text = Me.Entity.Password.PlainText
		End Sub

		Protected Overrides Sub WriteEntityFromUserInterface()
			' If no item is selected, the type falls back to Custom.
			Me.Entity.Type = Me.TypeField.GetSelectedTag(Of Persistency.Entities.Credentials.CredentialsType)(Persistency.Entities.Credentials.CredentialsType.Custom)
			Me.Entity.Username = Me.UsernameField.Text
			' A new encrypted string is built from the box's plain text on every write, even when
			' the password was not edited.
			Me.Entity.Password = EncryptedString.FromPlainText(Me.PasswordField.Text)
		End Sub

		#End Region

	End Class

End Namespace
