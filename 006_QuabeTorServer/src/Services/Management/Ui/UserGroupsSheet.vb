' Lists every user group in a table sorted by name, one row per group with its name, its user
' directory and three action buttons, plus a Create button above the list. The base list sheet
' supplies the table and the create window. This class defines the columns, fills the rows and
' wires the Create button, and it fills the table once during construction.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.Table
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Diagnostics
Imports QuabeTor.Server.Ui.Sheet

Namespace Services.Management.Ui

	Class UserGroupsSheet
	Inherits EntityListSheet(Of UserGroup)

  '#############################################################################################################################################################################

#Region "Ui"

	Friend Sub New()
		' The title is passed as a bracketed resource key rather than literal text.
		MyBase.New(Symbol.UserGroup, "[@ManagementService.Ui.UserGroupsSheet.Title@]", ManagementService.EntityWindowManager)
		' Rows are filled right after base construction, so the sheet has data as soon as it
		' exists.
		ReloadEntitiesTable()
  End Sub

  ''' <summary>
  ''' Five columns whose order must match the five cells each row adds in ReloadEntitiesTable: two
  ''' text columns splitting the width 50/50, then three fixed 20-unit centred columns for the Edit,
  ''' Delete and ViewDependencies button cells.
  ''' </summary>
  Protected Overrides Function CreateTableColumns() As IEnumerable(Of TableColumn)
    Return {New TableColumn("[@ManagementService.Ui.UserGroupsSheet.ListPage.UserGroupsTable.NameColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left, True),
            New TableColumn("[@ManagementService.Ui.UserGroupsSheet.ListPage.UserGroupsTable.UserDirectoryColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left, True),
            New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
            New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
            New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)}
	End Function

	''' <summary>
	''' Only one button is built here; its Clicked event is routed to ListPage_CreateButton_Clicked.
	''' </summary>
	Protected Overrides Function CreateButtons() As IEnumerable(Of Button)
		Dim lButtons As List(Of Button) = Nothing
		Dim lCreateButton As Button = Nothing

		lButtons = New List(Of Button)
		lCreateButton = New Button(Symbol.Create, "[@ManagementService.Ui.UserGroupsSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.UserGroupsSheet.ListPage.CreateButton.Tooltip@]")
		lButtons.Add(lCreateButton)
		AddHandler lCreateButton.Clicked, AddressOf ListPage_CreateButton_Clicked
		Return lButtons
	End Function

	Protected Overrides Sub ReloadEntitiesTable()
		With ListPage_EntitiesTable.Rows
			' Clearing first makes a reload replace the rows instead of appending duplicates.
			.Clear()

			For Each lUserGroup In From qUserGroup In RuntimeContext.Repository.QueryEntities(Of UserGroup)()
														 Select qUserGroup
														 Order By qUserGroup.Name
				' Each row carries its UserGroup, and a group without a user directory shows "-"
				' in the second column instead of dereferencing Nothing.
				.AddItem(New TableRow(lUserGroup)).Cells.AddItems(New TableCell() {New TableTextCell(lUserGroup.Name, False),
																																					 New TableTextCell(If(lUserGroup.UserDirectory Is Nothing, "-", lUserGroup.UserDirectory.Name), False),
                                                                           New TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.UserGroupsSheet.ListPage.UserGroupsTable.EditButton.Tooltip@]"),
                                                                           New TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.UserGroupsSheet.ListPage.UserGroupsTable.DeleteButton.Tooltip@]"),
                                                                           New TableButtonCell("ViewDependencies", Symbol.Dependencies, "[@ManagementService.Ui.UserGroupsSheet.ListPage.UserGroupsTable.ViewDependenciesButton.Tooltip@]")})
			Next
		End With
	End Sub

#End Region

  '#############################################################################################################################################################################

#Region "Notification Handlers"

	Private Sub ListPage_CreateButton_Clicked(pSender As String)
		DisplayCreateEntityWindow()
	End Sub

#End Region

	End Class

End Namespace
