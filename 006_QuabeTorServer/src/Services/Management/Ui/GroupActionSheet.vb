Imports Ui = QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui

	''' <summary>
	''' A sheet for the administrator user to update <see cref="GroupAction"/>s.
	''' </summary>
	Friend Class GroupActionSheet
		Inherits ActionSheet(Of GroupAction)

#Region " Ui - General Page "

		''' <summary>
		''' A field for setting the action name.
		''' </summary>
		Private ReadOnly Property GeneralPage_NameField As QuabeTor.Server.Ui.TextField = New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.GroupActionSheet.GeneralPage.NameField.Title@]")

		''' <summary>
		''' A field for setting the action condition.
		''' </summary>
		Protected ReadOnly Property GeneralPage_ConditionField As QuabeTor.Server.Ui.ExpressionField = New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.GroupActionSheet.GeneralPage.ConditionField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)

		''' <summary>
		''' A field for setting the behavior to take when encountering an exception.
		''' </summary>
		Private ReadOnly Property GeneralPage_ExceptionBehaviorField As QuabeTor.Server.Ui.DropDownField = New QuabeTor.Server.Ui.DropDownField("[@ManagementService.Ui.GroupActionSheet.GeneralPage.ExceptionBehaviorField.Title@]")

#End Region
#Region " Main "

		''' <summary>
		''' Creates a new instance of the <see cref="GroupActionSheet"/> class.
		''' </summary>
		''' <param name="pGroupAction">The group action entity to be shown within this sheet.</param>
		Friend Sub New(pGroupAction As GroupAction)
			MyBase.New(QuabeTor.Server.Ui.Symbol.Group, pGroupAction)

			' Must follow MyBase.New: VB assigns the field property initialisers only after the
			' base constructor returns, so the fields exist only from this point on.
			Initialize()
		End Sub

		''' <summary>
		''' Creates a new instance of the <see cref="GroupActionSheet" /> class.
		''' </summary>
		''' <remarks>
		''' This constructor is necessary for usage within generic methods, for example, when
		''' populating editor links after loading a group converter sheet.
		''' </remarks>
		Friend Sub New()
			' Builds the sheet with a Nothing entity. The members that load and write the entity
			' read Entity directly, so they assume one has been supplied.
			Me.New(Nothing)
		End Sub

		''' <summary>
		''' Populates this instance's user interface with controls.
		''' </summary>
		Protected Overrides Sub InitializeUi()
			MyBase.InitializeUi()

			' The general page holds a single group, and the fields appear in the order they are
			' added.
			Dim lGeneralPageGroupComponents = Me.Pages _
				.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.GroupActionSheet.GeneralPage.Title@]")).Components _
				.AddItem(New QuabeTor.Server.Ui.Group()).CastAs(Of QuabeTor.Server.Ui.Group)().Components
			lGeneralPageGroupComponents.Add(GeneralPage_NameField)
			lGeneralPageGroupComponents.Add(GeneralPage_ConditionField)
			lGeneralPageGroupComponents.Add(GeneralPage_ExceptionBehaviorField)

			' The appearance page is added after the general page, so it comes second.
			InitializeAppearancePage()
		End Sub

		''' <summary>
		''' Gets the window default width this instance's user interface.
		''' </summary>
		''' <returns>A <see cref="Ui.ComponentLength"/> instance.</returns>
		Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
			Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(700)
		End Function

		''' <summary>
		''' Gets the window default height this instance's user interface.
		''' </summary>
		''' <returns>A <see cref="Ui.ComponentLength"/> instance.</returns>
		Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
			Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(280)
		End Function

		''' <summary>
		''' Loads any supporting/dependent data into the user interface.
		''' </summary>
		Protected Overrides Sub LoadSupportingData()
			MyBase.LoadSupportingData()

			' The dropdown items come from the enum values, and their tags are the enum members.
			' They must be present before the entity's ExceptionBehavior can be selected by tag.
			GeneralPage_ExceptionBehaviorField.PopulateEnumValues(Of GroupAction.GroupActionExceptionBehavior)()
		End Sub

		''' <summary>
		''' Loads the attached entity into the user interface.
		''' </summary>
		Protected Overrides Sub LoadEntityIntoUserInterface()
			MyBase.LoadEntityIntoUserInterface()

			GeneralPage_NameField.Text = Entity.Name
			GeneralPage_ConditionField.Expression = Entity.Condition
			GeneralPage_ExceptionBehaviorField.SelectItemByTag(Entity.ExceptionBehavior)
		End Sub

		''' <summary>
		''' Writes the data from the user interface back to the entity.
		''' </summary>
		Protected Overrides Sub WriteEntityFromUserInterface()
			MyBase.WriteEntityFromUserInterface()

			Entity.Name = GeneralPage_NameField.Text
			Entity.Condition = GeneralPage_ConditionField.Expression
			' With no selection the behaviour falls back to DoNotHandle, so the entity always
			' receives a defined enum value.
			Entity.ExceptionBehavior = GeneralPage_ExceptionBehaviorField.GetSelectedTag(Of GroupAction.GroupActionExceptionBehavior)(GroupAction.GroupActionExceptionBehavior.DoNotHandle)
		End Sub

#End Region

	End Class

End Namespace
