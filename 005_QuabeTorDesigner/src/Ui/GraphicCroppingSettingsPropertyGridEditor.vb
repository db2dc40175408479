' Edits a graphic cropping settings structure as a property grid editor. A mode drop-down chooses
' between no cropping, custom cropping and automatic cropping, and four custom crop fields sit
' below it. UpdateUi shows those four fields only while the mode is Custom. UpdateUi runs again
' each time a mode change is committed. LoadSupportingData must fill the drop-down before Value is
' set, because the setter assigns the mode to ModeFld.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime

Namespace Ui
Friend Class GraphicCroppingSettingsPropertyGridEditor


	#Region "Constructor"

	Public Sub New ()
		MyBase.New ()
		InitializeComponent ()
	End Sub

	#End Region


	#Region "Value property"

	''' <summary>
	''' Expose the cropping settings structure value
	''' </summary>
	''' <value></value>
	''' <remarks></remarks>
	Friend Overloads Property Value() As GraphicCroppingSettingsStructure
		Get
			' A new structure is built on every read, so callers never share state with the
			' editor.
			Dim result As New GraphicCroppingSettingsStructure()
			result.Mode = ModeFld.GetValueAs (Of GraphicCroppingMode)()

			Select Case result.Mode
				Case GraphicCroppingMode.Custom
					result.CustomTopCrop = CustomTopCropFld.Value
					result.CustomBottomCrop = CustomBottomCropFld.Value
					result.CustomLeftCrop = CustomLeftCropFld.Value
					result.CustomRightCrop = CustomRightCropFld.Value

				' Outside Custom mode all four crops are returned as zero, even if the hidden
				' fields still hold earlier numbers.
				Case Else
					result.CustomTopCrop = 0
					result.CustomBottomCrop = 0
					result.CustomLeftCrop = 0
					result.CustomRightCrop = 0

			End Select

			Return result
		End Get
		Set(ByVal value As GraphicCroppingSettingsStructure)
			' A Nothing value is treated as a default structure, so the fields are reset instead
			' of failing.
			If value Is Nothing Then
				value = New GraphicCroppingSettingsStructure()
			End If

			ModeFld.Value = value.Mode
			' All four crops are loaded whatever the mode, so switching to Custom later shows the
			' stored values.
			CustomTopCropFld.Value = value.CustomTopCrop
			CustomBottomCropFld.Value = value.CustomBottomCrop
			CustomLeftCropFld.Value = value.CustomLeftCrop
			CustomRightCropFld.Value = value.CustomRightCrop
		End Set
	End Property

	#End Region


	#Region "Load support data"

	''' <summary>
	''' Load support data
	''' </summary>
	''' <remarks></remarks>
	Friend Overrides Sub LoadSupportingData()
		MyBase.LoadSupportingData()

		With ModeFld
			.ClearItems()
			' The item order puts DoNotCrop first, so SelectFirst makes DoNotCrop the default mode
			' until Value is assigned.
			.AddItems(New DropDownItem() {New DropDownItem(RuntimeContext.Localize ("[@Designer.Enum.GraphicCroppingMode.DoNotCrop@]"), GraphicCroppingMode.DoNotCrop),
 New DropDownItem(RuntimeContext.Localize ("[@Designer.Enum.GraphicCroppingMode.Custom@]"), GraphicCroppingMode.Custom),
 New DropDownItem(RuntimeContext.Localize ("[@Designer.Enum.GraphicCroppingMode.Automatic@]"), GraphicCroppingMode.Automatic)})
			.SelectFirst()
		End With
	End Sub

	#End Region


	#Region "UpdateUi"

	''' <summary>
	''' Update UI
	''' </summary>
	''' <remarks></remarks>
	Friend Overrides Sub UpdateUi()
		' The visibility changes are wrapped in the grid's update context, which is disposed at
		' End Using even if an exception is thrown.
		Using Grid.CreateUpdateContext
			MyBase.UpdateUi()
			Select Case ModeFld.GetValueAs(Of GraphicCroppingMode)()
				Case GraphicCroppingMode.Custom
					CustomTopCropFld.Visible = True
					CustomBottomCropFld.Visible = True
					CustomLeftCropFld.Visible = True
					CustomRightCropFld.Visible = True
				Case else
					CustomTopCropFld.Visible = False
					CustomBottomCropFld.Visible = False
					CustomLeftCropFld.Visible = False
					CustomRightCropFld.Visible = False
			End Select
		End Using
	End Sub

	#End Region


	#Region "Event handlers"

	Private Sub ModeFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ModeFld.ValueCommitted
		UpdateUi()
	End Sub

	#End Region

End Class
End Namespace
