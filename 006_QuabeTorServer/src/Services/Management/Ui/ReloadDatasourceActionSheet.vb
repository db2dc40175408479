' Lets the user pick which datasource a reload action targets, offering only datasources that
' support reloading, sorted by name, in one drop-down on a general page. Each override calls its
' base implementation first and then handles only this field. The field's items carry the
' datasource objects as tags, which is how the entity is shown in the drop-down and read back from
' it.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.DropDownInput

Namespace Services.Management.Ui
Friend Class ReloadDatasourceActionSheet
	Inherits ActionSheet(Of ReloadDatasourceAction)

#Region "Constructors"

	Friend Sub New(pReloadDatasourceAction As ReloadDatasourceAction)
		MyBase.New(Symbol.Datasource, pReloadDatasourceAction)

		Initialize()
	End Sub

	Friend Sub New()
		Me.New(Nothing)
	End Sub

#End Region

#Region "User Interface"

	Private ReadOnly Property GeneralPage_DatasourceField As DropDownField = New DropDownField("[@ManagementService.Ui.ReloadDatasourceActionSheet.GeneralPage.DatasourceField.Title@]")

	Protected Overrides Sub InitializeUi()
		MyBase.InitializeUi()

		'GENERAL PAGE
		Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ReloadDatasourceActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components.Add(GeneralPage_DatasourceField)

		'Let the base class initialize stuff on the APPEARANCE page.
		InitializeAppearancePage()
	End Sub

	Friend Overrides Function GetWindowWidth() As ComponentLength
		Return ComponentLength.FromAbsolute(600)
	End Function

	Friend Overrides Function GetWindowHeight() As ComponentLength
		Return ComponentLength.FromAbsolute(280)
	End Function

	Protected Overrides Sub LoadSupportingData()
		MyBase.LoadSupportingData()

		'Load datasources.
		With GeneralPage_DatasourceField.Items
			' Clearing first means loading again rebuilds the list rather than appending
			' duplicates.
			.Clear()

			' Datasources without the Reloading feature are left out entirely; each item's value
			' is the datasource Id as text and its tag is the datasource object itself.
			For Each lDatasource In WorkspaceContext.GetDatasources.Where(Function(qDatasource) qDatasource.HasFeatures(DatasourceFeature.Reloading)).OrderBy(Function(qDatasource) qDatasource.Name)
				.Add(New DropDownItem(lDatasource.Id.ToString, lDatasource.Name, lDatasource))
			Next
		End With

		' When no datasource supports reloading, the field ends up with no selection.
		GeneralPage_DatasourceField.SelectFirstOrNone()
	End Sub

	Protected Overrides Sub LoadEntityIntoUserInterface()
		' The entity's datasource is selected by tag, matching it against the objects added in
		' LoadSupportingData.
		MyBase.LoadEntityIntoUserInterface()

		'General page.
		GeneralPage_DatasourceField.SelectItemByTag(Entity.Datasource)
	End Sub

	Protected Overrides Sub WriteEntityFromUserInterface()
		' The selected item's tag becomes the action's datasource.
		MyBase.WriteEntityFromUserInterface()

		'General page.
		Entity.Datasource = GeneralPage_DatasourceField.GetSelectedTag(Of Datasource)
	End Sub

#End Region

End Class
End Namespace
