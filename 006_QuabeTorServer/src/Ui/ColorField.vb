' A titled field whose one Block shows a colour as its CSS background colour. An optional browse
' button at the front of the button list opens a colour browser window and writes the picked
' colour back through Color. IsReadOnly reports whether that button is present, and adding or
' removing it is how read-only is switched.
Namespace Ui
	Friend Class ColorField
		Inherits Field

		#Region "Internal - Properties"

		Friend Property Color As Drawing.Color
			Get
				' Returns the first background-colour property found, or white when there is none.
				For Each CssStyleProperty In Me.Block.CustomCssStyleProperties
					If TypeOf CssStyleProperty Is Web.CssStyleBackgroundColorProperty Then
						Return DirectCast(CssStyleProperty, Web.CssStyleBackgroundColorProperty).Color
					End If
				Next

				Return Drawing.Color.White
			End Get
			Set(value As Drawing.Color)
				' Removing before adding keeps at most one background-colour property, so the
				' getter sees the latest value.
				Me.Block.CustomCssStyleProperties.RemoveOf(Of Web.CssStyleBackgroundColorProperty)()
				Me.Block.CustomCssStyleProperties.Add(Web.CssStyleBackgroundColorProperty.FromColor(value))
			End Set
		End Property

		Friend Property IsReadOnly As Boolean
			Get
				For Each Component In Me.ButtonContainer.Components
					If TypeOf Component Is Button AndAlso DirectCast(Component, Button).Key = "Browse" Then
						Return False
					End If
				Next

				Return True
			End Get
			Set(value As Boolean)
				' The early return stops a second browse button being inserted, or some other
				' first button being removed.
				If value = Me.IsReadOnly Then Return

				If Not value Then
					Me.Buttons.Insert(0, New Button(Symbol.Pick, "[@Core.Ui.ColorField.BrowseButton.Tooltip@]"))
					Me.Buttons.First.Key = "Browse"
					AddHandler Me.Buttons.First.Clicked, AddressOf Me.BrowseButton_Clicked
				Else
					' The browse button is at index 0 because the insert above puts it there.
					Me.Buttons.RemoveAt(0)
				End If
			End Set
		End Property

		Friend Property AllowColorSelection As Boolean
			Get
				Return Me.Buttons.First.Visible
			End Get
			Set(value As Boolean)
				Me.Buttons.First.Visible = value
			End Set
		End Property

		#End Region

		#Region "Private - Properties"

		Private ReadOnly Property Block As Block
			Get
				Return DirectCast(Me.FieldComponents.First, Block)
			End Get
		End Property

		#End Region

		#Region "(Constructors)"

		Friend Sub New(pTitle As String)
			MyBase.New(pTitle, New Component() {New Block(ComponentLength.FromPercentage(100), ComponentLength.FromAbsolute(26), "Base_ColorField_Block")})

			Me.Color = Drawing.Color.White
			Me.IsReadOnly = False
		End Sub

		#End Region

		#Region "Private - Methods"

		Private Sub BrowseButton_Clicked(pSender As String)
			Me.Page.DisplayWindow(BrowserSheet.CreateColorBrowserWindow(
				Sub(pResult As Window.WindowResult)
					' A cancelled window leaves the colour unchanged; otherwise Tag holds the
					' picked colour.
					If Not pResult.HasBeenCancelled Then Me.Color = DirectCast(pResult.Tag, Drawing.Color)
				End Sub
			))
		End Sub

		#End Region

	End Class

End Namespace
