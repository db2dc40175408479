' Provides management-UI editing sheets for global modules and for QlikView Server document
' datasources, plus a reusable control for editing a list of user directory user group queries.
' Each sheet builds its components in InitializeUi, copies entity values into them in
' LoadEntityIntoUserInterface and copies them back in WriteEntityFromUserInterface. The datasource
' sheet does not build its own page; it appends its fields to the last group of the first page
' that DatasourceSheet creates. The queries editor keeps a reference to an entity list, mirrors it
' in a table, and edits that list directly through entity windows and delete dialogs, rebuilding
' the table after each change.
Imports QuabeTor.Server.Ui
Imports UiElements = QuabeTor.Server.Ui

Namespace Services.Management.Ui

	''' <summary>
	''' Sheet with one page that holds a module's name and its code, plus a button that checks the
	''' code's syntax without saving it.
	''' </summary>
	Friend Class GlobalModuleSheet
		Inherits EntitySheet(Of Persistency.Entities.GlobalModule)

#Region "Page General"

		Private ReadOnly Property GeneralPage_NameField As UiElements.TextField = New UiElements.TextField("[@ManagementService.Ui.GlobalModuleSheet.GeneralPage.NameField.Title@]")
		Private ReadOnly Property GeneralPage_CodeField As UiElements.TextField = New UiElements.TextField("[@ManagementService.Ui.GlobalModuleSheet.GeneralPage.CodeField.Title@]")
		''' <summary>
		''' The click handler attached in InitializeUi performs the syntax check; the button holds
		''' no state of its own.
		''' </summary>
		Private ReadOnly Property GeneralPage_ValidateSyntaxButton As UiElements.Button = New UiElements.Button(UiElements.Symbol.Test, "[@ManagementService.Ui.GlobalModuleSheet.GeneralPage.ValidateSyntaxButton.Caption@]", "[@ManagementService.Ui.GlobalModuleSheet.GeneralPage.ValidateSyntaxButton.Tooltip@]")

#End Region

		''' <summary>
		''' In Visual Basic the field initializers above run only after MyBase.New returns, so
		''' Initialize is called here, once the fields exist; an override reached from the base
		''' constructor would still see them as Nothing.
		''' </summary>
		Friend Sub New(pGlobalModule As Persistency.Entities.GlobalModule)
			MyBase.New(UiElements.Symbol.CodeModule, pGlobalModule)

			Initialize()
		End Sub

		Friend Sub New()
			Me.New(Nothing)
		End Sub

		Protected Overrides Sub InitializeUi()
			MyBase.InitializeUi()

#Region "Page General"

			' AddItem returns the item it added, so one chain creates the page, adds a Group to it
			' and casts that group so that its Components collection is the target of the With
			' block.
			With Pages.AddItem(New UiElements.Sheet.SheetPage("[@ManagementService.Ui.GlobalModuleSheet.GeneralPage.Title@]")).Components.AddItem(New UiElements.Group).CastAs(Of UiElements.Group).Components
				.Add(GeneralPage_NameField)

				' The code field is set up before it is added: monospace text, several lines, and
				' 100% height so that it fills the space the name field and button leave.
				With GeneralPage_CodeField
					.FontType = UiFontType.Monospace
					.Multiline = True
					.Height = ComponentLength.FromPercentage(100)
				End With

				.Add(GeneralPage_CodeField)

				.Add(GeneralPage_ValidateSyntaxButton)
				' The check runs on a throwaway entity that carries the current Id and the values
				' from the form, written by the one-argument overload of
				' WriteEntityFromUserInterface. Me.Entity is never passed to the validator, so
				' text that has not been saved can be checked.
				AddHandler GeneralPage_ValidateSyntaxButton.Clicked, Sub(pKey As String)
					Dim lTempGlobalModuleToValidateSyntax As New Persistency.Entities.GlobalModule
					lTempGlobalModuleToValidateSyntax.Id = Me.Entity.Id
					Me.WriteEntityFromUserInterface(lTempGlobalModuleToValidateSyntax)

					UiSupporter.PerformSyntaxValidation(Nothing, lTempGlobalModuleToValidateSyntax)
				End Sub
			End With

#End Region

		End Sub

		''' <summary>
		''' Fixed 1200 by 800 window, larger than the datasource sheet's, to give the multi-line
		''' code field room.
		''' </summary>
		Friend Overrides Function GetWindowWidth() As ComponentLength
			Return ComponentLength.FromAbsolute(1200)
		End Function

		Friend Overrides Function GetWindowHeight() As ComponentLength
			Return ComponentLength.FromAbsolute(800)
		End Function

		''' <summary>
		''' Name and Code map one to one onto the two text fields. Unlike the datasource sheet, this
		''' override does not call MyBase.
		''' </summary>
		Protected Overrides Sub LoadEntityIntoUserInterface()
			GeneralPage_NameField.Text = Me.Entity.Name
			GeneralPage_CodeField.Text = Me.Entity.Code
		End Sub

		Protected Overrides Sub WriteEntityFromUserInterface()
			Me.Entity.Name = GeneralPage_NameField.Text
			Me.Entity.Code = GeneralPage_CodeField.Text
		End Sub

	End Class

	''' <summary>
	''' Sheet for a datasource read from a QlikView Server document. Each of the three optional
	''' steps has a checkbox, and that checkbox enables the fields that belong to it.
	''' </summary>
	Friend Class QlikViewServerDocumentDatasourceSheet
		Inherits DatasourceSheet(Of Persistency.Entities.QlikViewServerDocumentDatasource)

#Region "Page General"

		Private ReadOnly Property GeneralPage_QvpUrlField As UiElements.TextField = New UiElements.TextField("[@ManagementService.Ui.QlikViewServerDocumentDatasourceSheet.GeneralPage.QvpUrlField.Title@]")
		Private ReadOnly Property GeneralPage_UseCustomSectionAccessCredentialsField As UiElements.CheckboxField = New UiElements.CheckboxField("[@ManagementService.Ui.QlikViewServerDocumentDatasourceSheet.GeneralPage.UseCustomSectionAccessCredentialsField.Title@]")
		Private ReadOnly Property GeneralPage_SectionAccessUsernameField As UiElements.TextField = New UiElements.TextField("[@ManagementService.Ui.QlikViewServerDocumentDatasourceSheet.GeneralPage.SectionAccessUsernameField.Title@]")
		Private ReadOnly Property GeneralPage_SectionAccessPasswordField As UiElements.TextField = New UiElements.TextField("[@ManagementService.Ui.QlikViewServerDocumentDatasourceSheet.GeneralPage.SectionAccessPasswordField.Title@]")
		Private ReadOnly Property GeneralPage_SetFilterBeforeRebuildingCacheField As UiElements.CheckboxField = New UiElements.CheckboxField("[@ManagementService.Ui.QlikViewServerDocumentDatasourceSheet.GeneralPage.SetFilterBeforeRebuildingCacheField.Title@]")
		Private ReadOnly Property GeneralPage_FilterFieldNameField As UiElements.TextField = New UiElements.TextField("[@ManagementService.Ui.QlikViewServerDocumentDatasourceSheet.GeneralPage.FilterFieldNameField.Title@]")
		''' <summary>
		''' The filter value is an expression rather than plain text, typed as a filter value that
		''' is applied before the cache is rebuilt.
		''' </summary>
		Private ReadOnly Property GeneralPage_FilterValueField As UiElements.ExpressionField = New UiElements.ExpressionField("[@ManagementService.Ui.QlikViewServerDocumentDatasourceSheet.GeneralPage.FilterValueField.Title@]", UiElements.ExpressionField.ExpressionType.DatasourcePreCacheRebuildFilterValue)
		Private ReadOnly Property GeneralPage_ClickButtonBeforeRebuildingCacheField As UiElements.CheckboxField = New UiElements.CheckboxField("[@ManagementService.Ui.QlikViewServerDocumentDatasourceSheet.GeneralPage.ClickButtonBeforeRebuildingCacheField.Title@]")
		Private ReadOnly Property GeneralPage_ButtonIdField As UiElements.TextField = New UiElements.TextField("[@ManagementService.Ui.QlikViewServerDocumentDatasourceSheet.GeneralPage.ButtonIdField.Title@]")

#End Region

		''' <summary>
		''' As in GlobalModuleSheet, Initialize runs only after the field initializers have run.
		''' </summary>
		Friend Sub New(pDatasource As Persistency.Entities.QlikViewServerDocumentDatasource)
			MyBase.New(pDatasource)

			Initialize()
		End Sub

		Friend Sub New()
			Me.New(Nothing)
		End Sub

		Protected Overrides Sub InitializeUi()
			MyBase.InitializeUi()

#Region "Page General"

			' MyBase.InitializeUi must run first, because it creates the first page and a Group as
			' that page's last component. The cast fails if that last component is anything else.
			With Me.Pages.First.Components.Last.CastAs(Of UiElements.Group).Components
				.Add(GeneralPage_QvpUrlField)

				.Add(GeneralPage_UseCustomSectionAccessCredentialsField)
				AddHandler GeneralPage_UseCustomSectionAccessCredentialsField.CheckedChanged, AddressOf GeneralPage_UseCustomSectionAccessCredentialsField_CheckedChanged
				' Each dependent field starts disabled. Its CheckedChanged handler keeps it in
				' step with its checkbox afterwards.
				GeneralPage_SectionAccessUsernameField.Enabled = False
				.Add(GeneralPage_SectionAccessUsernameField)
				With GeneralPage_SectionAccessPasswordField
					.Enabled = False
					' ObscureText masks the password as it is typed.
					.ObscureText = True
				End With
				.Add(GeneralPage_SectionAccessPasswordField)

				.Add(GeneralPage_SetFilterBeforeRebuildingCacheField)
				AddHandler GeneralPage_SetFilterBeforeRebuildingCacheField.CheckedChanged, AddressOf GeneralPage_SetFilterBeforeRebuildingCacheField_CheckedChanged
				GeneralPage_FilterFieldNameField.Enabled = False
				.Add(GeneralPage_FilterFieldNameField)
				GeneralPage_FilterValueField.Enabled = False
				.Add(GeneralPage_FilterValueField)

				.Add(GeneralPage_ClickButtonBeforeRebuildingCacheField)
				AddHandler GeneralPage_ClickButtonBeforeRebuildingCacheField.CheckedChanged, AddressOf GeneralPage_ClickButtonBeforeRebuildingCacheField_CheckedChanged
				GeneralPage_ButtonIdField.Enabled = False
				.Add(GeneralPage_ButtonIdField)
			End With

#End Region

		End Sub

		''' <summary>
		''' Username and password are enabled together, only while custom section access credentials
		''' are checked.
		''' </summary>
		Private Sub GeneralPage_UseCustomSectionAccessCredentialsField_CheckedChanged()
			GeneralPage_SectionAccessUsernameField.Enabled = GeneralPage_UseCustomSectionAccessCredentialsField.Checked
			GeneralPage_SectionAccessPasswordField.Enabled = GeneralPage_UseCustomSectionAccessCredentialsField.Checked
		End Sub

		''' <summary>
		''' Both filter fields follow the filter checkbox: one holds the field name, the other the
		''' value expression.
		''' </summary>
		Private Sub GeneralPage_SetFilterBeforeRebuildingCacheField_CheckedChanged()
			GeneralPage_FilterFieldNameField.Enabled = GeneralPage_SetFilterBeforeRebuildingCacheField.Checked
			GeneralPage_FilterValueField.Enabled = GeneralPage_SetFilterBeforeRebuildingCacheField.Checked
		End Sub

		''' <summary>
		''' The button id field follows the click-button checkbox.
		''' </summary>
		Private Sub GeneralPage_ClickButtonBeforeRebuildingCacheField_CheckedChanged()
			GeneralPage_ButtonIdField.Enabled = GeneralPage_ClickButtonBeforeRebuildingCacheField.Checked
		End Sub

		Friend Overrides Function GetWindowWidth() As ComponentLength
			Return ComponentLength.FromAbsolute(700)
		End Function

		Friend Overrides Function GetWindowHeight() As ComponentLength
			Return ComponentLength.FromAbsolute(490)
		End Function

		''' <summary>
		''' The password is held as an EncryptedString, and its PlainText is put into the masked
		''' field so that it can be edited.
		''' </summary>
		Protected Overrides Sub LoadEntityIntoUserInterface()
			MyBase.LoadEntityIntoUserInterface()

			Me.GeneralPage_QvpUrlField.Text = Me.Entity.QvpUrl
			Me.GeneralPage_UseCustomSectionAccessCredentialsField.Checked = Me.Entity.UseCustomSectionAccessCredentials
			Me.GeneralPage_SectionAccessUsernameField.Text = Me.Entity.SectionAccessUsername
			Me.GeneralPage_SectionAccessPasswordField.Text = Me.Entity.SectionAccessPassword.PlainText
			Me.GeneralPage_SetFilterBeforeRebuildingCacheField.Checked = Me.Entity.SetFilterBeforeRebuildingCache
			Me.GeneralPage_FilterFieldNameField.Text = Me.Entity.FilterFieldName
			Me.GeneralPage_FilterValueField.Expression = Me.Entity.FilterValue
			Me.GeneralPage_ClickButtonBeforeRebuildingCacheField.Checked = Me.Entity.ClickButtonBeforeRebuildingCache
			Me.GeneralPage_ButtonIdField.Text = Me.Entity.ButtonId
		End Sub

		''' <summary>
		''' The base values are written first. After that, each unchecked option clears its
		''' dependent values instead of keeping what is on screen. For example, if the user typed
		''' "admin" and then unchecked custom credentials, the stored username is empty and the
		''' password is an encrypted empty string.
		''' </summary>
		Protected Overrides Sub WriteEntityFromUserInterface()
			MyBase.WriteEntityFromUserInterface()

			Me.Entity.QvpUrl = Me.GeneralPage_QvpUrlField.Text
			Me.Entity.UseCustomSectionAccessCredentials = Me.GeneralPage_UseCustomSectionAccessCredentialsField.Checked
			If Me.Entity.UseCustomSectionAccessCredentials Then
				Me.Entity.SectionAccessUsername = Me.GeneralPage_SectionAccessUsernameField.Text
				' The typed plain text is wrapped into a new EncryptedString each time the entity
				' is written.
				Me.Entity.SectionAccessPassword = Data.EncryptedString.FromPlainText(Me.GeneralPage_SectionAccessPasswordField.Text)
			Else
				Me.Entity.SectionAccessUsername = String.Empty
				Me.Entity.SectionAccessPassword = Data.EncryptedString.FromPlainText(String.Empty)
			End If
			Me.Entity.SetFilterBeforeRebuildingCache = Me.GeneralPage_SetFilterBeforeRebuildingCacheField.Checked
			If Me.Entity.SetFilterBeforeRebuildingCache Then
				Me.Entity.FilterFieldName = Me.GeneralPage_FilterFieldNameField.Text
				Me.Entity.FilterValue = Me.GeneralPage_FilterValueField.Expression
			Else
				Me.Entity.FilterFieldName = String.Empty
				' A disabled filter stores Nothing as its expression, while the field name becomes
				' an empty string.
				Me.Entity.FilterValue = Nothing
			End If
			Me.Entity.ClickButtonBeforeRebuildingCache = Me.GeneralPage_ClickButtonBeforeRebuildingCacheField.Checked
			If Me.Entity.ClickButtonBeforeRebuildingCache Then
				Me.Entity.ButtonId = Me.GeneralPage_ButtonIdField.Text
			Else
				Me.Entity.ButtonId = String.Empty
			End If
		End Sub

	End Class

	''' <summary>
	''' Control that shows a list of user group queries as a table with Edit and Delete buttons on
	''' each row and a create button below it. Changes go straight into the assigned EntityList.
	''' </summary>
	Friend Class UserDirectoryUserGroupQueriesEditor
		Inherits UiElements.SizableControl

		''' <summary>
		''' Backing store for Queries. It is a reference to the caller's list, not a copy.
		''' </summary>
		Private m_Queries As Persistency.EntityList(Of Persistency.Entities.UserDirectoryUserGroupQuery) = Nothing
		''' <summary>
		''' Three columns: the query name takes the remaining width, and two 20-pixel columns
		''' without titles hold the edit and delete buttons.
		''' </summary>
		Private ReadOnly Property QueriesTable As UiElements.Table = New UiElements.Table(New UiElements.Table.TableColumn() {New UiElements.Table.TableColumn("[@ManagementService.Ui.UserDirectoryUserGroupQueriesEditor.QueriesTable.NameColumn.Title@]", ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left), New UiElements.Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center), New UiElements.Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})
		Protected ReadOnly Property CreateButton As UiElements.Button = New UiElements.Button(UiElements.Symbol.Create, "[@ManagementService.Ui.UserDirectoryUserGroupQueriesEditor.CreateButton.Caption@]", "[@ManagementService.Ui.UserDirectoryUserGroupQueriesEditor.CreateButton.Tooltip@]")

		''' <summary>
		''' Assigning the list rebuilds the table. Changes made to the same list from outside are
		''' not shown until something reloads it.
		''' </summary>
		Friend Property Queries As Persistency.EntityList(Of Persistency.Entities.UserDirectoryUserGroupQuery)
			Get
				Return Me.m_Queries
			End Get
			Set
				Me.m_Queries = Value
				Me.ReloadQueriesTable()
			End Set
		End Property

		Friend Sub New()
			MyBase.New()

			' The table comes first and the create button second, stacked vertically with 10 units
			' between them, as the box overrides below define.
			Me.ChildComponents.AddItems(New UiElements.Component() {Me.QueriesTable, Me.CreateButton})

			With Me.QueriesTable
				.Width = ComponentLength.FromPercentage(100)
				.Height = ComponentLength.FromPercentage(100)
			End With
			AddHandler Me.QueriesTable.CellButtonClicked, AddressOf Me.QueriesTable_CellButtonClicked
			' Opens a window for a new query entity. It is added to the list only if that window
			' reports changed data.
			AddHandler Me.CreateButton.Clicked, Sub(pSender As String)
				Me.Page.DisplayWindow(Services.Management.ManagementService.EntityWindowManager.CreateWindow(GetType(Persistency.Entities.UserDirectoryUserGroupQuery), AddressOf Me.CreateQueryWindow_Closed))
			End Sub
		End Sub

		Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
			Return ControlStackDirection.Vertical
		End Function

		Protected Overrides Function GetBoxStackSpacing() As Double
			Return 10
		End Function

		Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
			Return ControlHorizontalAlignment.Left
		End Function

		Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
			Return ControlVerticalAlignment.Top
		End Function

		''' <summary>
		''' Clears and rebuilds every row. Each row's Tag is its query entity, and the button keys
		''' "Edit" and "Delete" come back as pSender in QueriesTable_CellButtonClicked. A list of
		''' Nothing leaves the table empty.
		''' </summary>
		Private Sub ReloadQueriesTable()
			With Me.QueriesTable.Rows
				.Clear()

				If Me.Queries IsNot Nothing Then
					For Each lQuery As Persistency.Entities.UserDirectoryUserGroupQuery In Me.Queries
						.AddItem(New UiElements.Table.TableRow(lQuery)).Cells.AddItems(New UiElements.Table.TableCell() {
						 New UiElements.Table.TableTextCell(lQuery.Name),
						 New UiElements.Table.TableButtonCell("Edit", UiElements.Symbol.Edit, "[@ManagementService.Ui.UserDirectoryUserGroupQueriesEditor.QueriesTable.EditButton.Tooltip@]"),
						 New UiElements.Table.TableButtonCell("Delete", UiElements.Symbol.Delete, "[@ManagementService.Ui.UserDirectoryUserGroupQueriesEditor.QueriesTable.DeleteButton.Tooltip@]")
					   })
					Next lQuery
				End If
			End With
		End Sub

		''' <summary>
		''' pSender is the button key and pData identifies the row. The row's Tag supplies the
		''' entity, and any other key is ignored.
		''' </summary>
		Private Sub QueriesTable_CellButtonClicked(pSender As String, pData As String)
			Select Case pSender
				Case "Edit"
					' The entity window receives the existing entity from the row. On close, only
					' the table is rebuilt, so the list itself is not changed here.
					Me.Page.DisplayWindow(Services.Management.ManagementService.EntityWindowManager.CreateWindow(CType(Me.QueriesTable.GetRow(pData).Tag, Persistency.Entity), AddressOf Me.QueriesWindow_Closed))
				Case "Delete"
					' The row's entity is handed to the dialog and comes back as pResult.Entity
					' when the dialog closes.
					Me.Page.DisplayNotificationDialog(New UiElements.NotificationDialog(Data.Notification.CreateReallyDeleteThisItemUiNotification, Me.QueriesTable.GetRow(pData).Tag, Nothing, AddressOf Me.DeleteQueryNotificationDialog_Closed))
			End Select
		End Sub

		''' <summary>
		''' Rebuilds only when the window reports changed data, so the row shows the edited name.
		''' </summary>
		Private Sub QueriesWindow_Closed(pResult As UiElements.Window.WindowResult)
			If pResult.HasDataBeenChanged Then
				Me.ReloadQueriesTable()
			End If
		End Sub

		''' <summary>
		''' Removes the entity carried by the dialog result from the list, then redraws. A cancelled
		''' dialog changes nothing.
		''' </summary>
		Private Sub DeleteQueryNotificationDialog_Closed(pResult As UiElements.NotificationDialog.NotificationDialogResult)
			If Not pResult.HasBeenCancelled Then
				Me.Queries.Remove(pResult.Entity)
				Me.ReloadQueriesTable()
			End If
		End Sub

		''' <summary>
		''' Adds the newly created entity to the end of the list, so it appears as the last row
		''' after the reload.
		''' </summary>
		Private Sub CreateQueryWindow_Closed(pResult As UiElements.Window.WindowResult)
			If pResult.HasDataBeenChanged Then
				Me.Queries.Add(pResult.Entity)
				Me.ReloadQueriesTable()
			End If
		End Sub

	End Class

End Namespace
