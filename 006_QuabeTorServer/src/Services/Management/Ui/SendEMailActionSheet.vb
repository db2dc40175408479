' Provides the editor sheet for a send-email action, laid out as four tabs (general settings,
' attachments, recipients, custom headers) followed by the appearance page. LoadSupportingData
' fills the server and body-type dropdowns. LoadEntityIntoUserInterface copies the action's values
' into the fields, and WriteEntityFromUserInterface copies them back, clearing values that the
' chosen server or body type makes irrelevant. The three tables mirror the action's child
' collections. Each create, edit or delete callback changes that collection and then rebuilds the
' table from it. UpdateUserInterface reacts to the server and body-type dropdowns by gating the
' custom-address checkbox and showing either the body expression or the report document picker.
Imports Microsoft.VisualBasic.CompilerServices
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Data

Namespace Services.Management.Ui
	''' <summary>
	''' Every field below is a read-only auto-property created once per sheet, with its title given
	''' as a bracketed localization key, so the same component instances are added to pages, wired
	''' to handlers and read back later.
	''' </summary>
	Friend Class SendEMailActionSheet
		Inherits ActionSheet(Of SendEMailAction)

#Region "Instance Members"
#Region "Properties"
		''' <summary>
		''' Each item carries the EMailServer entity as its tag, which UpdateUserInterface and
		''' WriteEntityFromUserInterface read through GetSelectedTag to check whether custom sender
		''' addresses are supported.
		''' </summary>
		Private ReadOnly Property GeneralPage_EMailServerField As New DropDownField("[@ManagementService.Ui.SendEMailActionSheet.GeneralPage.EMailServerField.Title@]")

		''' <summary>
		''' The enabled state depends on the selected server and a workspace permission (see
		''' UpdateUserInterface); its CheckedChanged handler in turn enables or disables the two
		''' address fields below.
		''' </summary>
		Private ReadOnly Property GeneralPage_UseCustomSenderAndReplyToEMailAddressesField As New CheckboxField("[@ManagementService.Ui.SendEMailActionSheet.GeneralPage.UseCustomSenderAndReplyToEMailAddressesField.Title@]")

		Private ReadOnly Property GeneralPage_CustomSenderEMailAddressField As New ExpressionField("[@ManagementService.Ui.SendEMailActionSheet.GeneralPage.CustomSenderEMailAddressField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

		Private ReadOnly Property GeneralPage_CustomReplyToEMailAddressField As New ExpressionField("[@ManagementService.Ui.SendEMailActionSheet.GeneralPage.CustomReplyToEMailAddressField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

		''' <summary>
		''' Stored in the entity's SendEMailEvenIfThereAreNoAttachments flag.
		''' </summary>
		Private ReadOnly Property GeneralPage_SendEMailEvenIfThereAreNotAttachmentsField As New CheckboxField("[@ManagementService.Ui.SendEMailActionSheet.GeneralPage.SendEMailEvenIfThereAreNotAttachmentsField.Title@]")

		Private ReadOnly Property GeneralPage_SubjectField As New ExpressionField("[@ManagementService.Ui.SendEMailActionSheet.GeneralPage.SubjectField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

		''' <summary>
		''' Filled from the SendEMailActionBodyType enum; the selection decides which of the two
		''' body fields is visible and which file type the document list is filtered to.
		''' </summary>
		Private ReadOnly Property GeneralPage_BodyTypeField As New DropDownField("[@ManagementService.Ui.SendEMailActionSheet.GeneralPage.BodyTypeField.Title@]")

		Private ReadOnly Property GeneralPage_BodyExpressionField As New ExpressionField("[@ManagementService.Ui.SendEMailActionSheet.GeneralPage.BodyExpressionField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

		''' <summary>
		''' Items use the report document name as value, caption and tag alike, so either lookup
		''' style finds the same item.
		''' </summary>
		Private ReadOnly Property GeneralPage_BodyReportDocumentNameField As New DropDownField("[@ManagementService.Ui.SendEMailActionSheet.GeneralPage.BodyReportDocumentNameField.Title@]")

		''' <summary>
		''' A name column filling the remaining width plus two fixed 20-unit columns for the edit
		''' and delete buttons added per row in ReloadAttachmentSpecificationsTable.
		''' </summary>
		Private ReadOnly Property AttachmentsPage_AttachmentsTable As _
			  New Table({New Table.TableColumn("[@ManagementService.Ui.SendEMailActionSheet.AttachmentsPage.AttachmentSpecificationsTable.NameColumn.Title@]", ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})

		Private ReadOnly Property AttachmentsPage_CreateButton As New Button(Symbol.Create, "[@ManagementService.Ui.SendEMailActionSheet.AttachmentsPage.CreateButton.Caption@]", "[@ManagementService.Ui.SendEMailActionSheet.AttachmentsPage.CreateButton.Tooltip@]")

		''' <summary>
		''' Type takes 20% and selector 80% of the flexible width; the two 20-unit columns hold the
		''' edit and delete buttons.
		''' </summary>
		Private ReadOnly Property RecipientsPage_RecipientsReferencesTable As _
			  New Table({New Table.TableColumn("[@ManagementService.Ui.SendEMailActionSheet.RecipientsPage.RecipientsReferencesTable.TypeColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Left), New Table.TableColumn("[@ManagementService.Ui.SendEMailActionSheet.RecipientsPage.RecipientsReferencesTable.SelectorColumn.Title@]", ComponentLength.FromPercentage(80), ControlHorizontalAlignment.Left), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})

		Private ReadOnly Property RecipientsPage_CreateButton As New Button(Symbol.Create, "[@ManagementService.Ui.SendEMailActionSheet.RecipientsPage.CreateButton.Caption@]", "[@ManagementService.Ui.SendEMailActionSheet.RecipientsPage.CreateButton.Tooltip@]")

		''' <summary>
		''' Header name and value share the flexible width equally; the last two columns hold the
		''' row buttons.
		''' </summary>
		Private ReadOnly Property CustomHeadersPage_CustomHeadersTable As _
			  New Table({New Table.TableColumn("[@ManagementService.Ui.SendEMailActionSheet.CustomHeadersPage.CustomHeadersTable.NameColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left), New Table.TableColumn("[@ManagementService.Ui.SendEMailActionSheet.CustomHeadersPage.CustomHeadersTable.ValueColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})

		Private ReadOnly Property CustomHeadersPage_CreateButton As New Button(Symbol.Create, "[@ManagementService.Ui.SendEMailActionSheet.CustomHeadersPage.CreateButton.Caption@]", "[@ManagementService.Ui.SendEMailActionSheet.CustomHeadersPage.CreateButton.Tooltip@]")

#End Region

#End Region

#Region "Constructor Methods"
		''' <summary>
		''' Hands the email symbol and the action being edited to the base sheet before running the
		''' base Initialize.
		''' </summary>
		Friend Sub New(pSendEMailAction As SendEMailAction)
			MyBase.New(pSymbol:=Symbol.EMail, pAction:=pSendEMailAction)

			Me.Initialize()
		End Sub

		''' <summary>
		''' Delegates with Nothing as the action.
		''' </summary>
		Friend Sub New()
			Me.New(Nothing)
		End Sub
#End Region

#Region "Base Class Interface"
		''' <summary>
		''' Each page receives a single Group, and components appear in that group in the order they
		''' are added here; handlers are attached as each component is added.
		''' </summary>
		Protected Overrides Sub InitializeUi()
			MyBase.InitializeUi()

			'  General
			With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SendEMailActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components
				'  EMail Server
				.Add(Me.GeneralPage_EMailServerField)
				' Reruns UpdateUserInterface so the custom-address checkbox follows whether the
				' newly chosen server supports sender and reply-to addresses.
				AddHandler Me.GeneralPage_EMailServerField.SelectionChanged, AddressOf Me.UpdateUserInterface

				'  Custom Sender And Reply To EMail Addresses
				.Add(Me.GeneralPage_UseCustomSenderAndReplyToEMailAddressesField)
				' An address field is editable only while the checkbox is both checked and
				' enabled; this lambda runs only when Checked changes, not when Enabled alone
				' changes.
				AddHandler Me.GeneralPage_UseCustomSenderAndReplyToEMailAddressesField.CheckedChanged, Sub()
																									   Me.GeneralPage_CustomSenderEMailAddressField.Enabled = (Me.GeneralPage_UseCustomSenderAndReplyToEMailAddressesField.Checked AndAlso Me.GeneralPage_UseCustomSenderAndReplyToEMailAddressesField.Enabled)
																									   Me.GeneralPage_CustomReplyToEMailAddressField.Enabled = (Me.GeneralPage_UseCustomSenderAndReplyToEMailAddressesField.Checked AndAlso Me.GeneralPage_UseCustomSenderAndReplyToEMailAddressesField.Enabled)
																								   End Sub
				' Starts disabled because the CheckedChanged handler has not run yet, and the
				' checkbox starts unchecked.
				Me.GeneralPage_CustomSenderEMailAddressField.Enabled = False
				.Add(Me.GeneralPage_CustomSenderEMailAddressField)
				Me.GeneralPage_CustomReplyToEMailAddressField.Enabled = False
				.Add(Me.GeneralPage_CustomReplyToEMailAddressField)

				'  Send EMail Even If There Are Not Attachments
				.Add(Me.GeneralPage_SendEMailEvenIfThereAreNotAttachmentsField)

				'  Subject
				.Add(Me.GeneralPage_SubjectField)

				'  Body Type
				.Add(Me.GeneralPage_BodyTypeField)
				' Reruns UpdateUserInterface, which swaps the visible body field and, for
				' document-based types, reloads the document list filtered to the new type.
				AddHandler Me.GeneralPage_BodyTypeField.SelectionChanged, AddressOf Me.UpdateUserInterface

				'  Body Expression
				With Me.GeneralPage_BodyExpressionField
					' A tall multi-line editor, since this expression is the whole message body.
					.Multiline = True
					.Height = ComponentLength.FromAbsolute(200)
				End With
				.Add(Me.GeneralPage_BodyExpressionField)

				'  Body Report Document Name
				.Add(Me.GeneralPage_BodyReportDocumentNameField)
			End With

			'  Attachments
			With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SendEMailActionSheet.AttachmentsPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components
				.Add(Me.AttachmentsPage_AttachmentsTable)
				' Cell button events pass the button cell's name ("Edit" or "Delete") and a string
				' identifying the row; the handler resolves the row from that string.
				AddHandler Me.AttachmentsPage_AttachmentsTable.CellButtonClicked, AddressOf Me.AttachmentsPage_AttachmentSpecificationsTable_CellButtonClicked
				.Add(Me.AttachmentsPage_CreateButton)
				AddHandler Me.AttachmentsPage_CreateButton.Clicked, AddressOf Me.AttachmentsPage_CreateButton_Clicked
			End With

			'  Recipients
			With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SendEMailActionSheet.RecipientsPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components
				.Add(Me.RecipientsPage_RecipientsReferencesTable)
				AddHandler Me.RecipientsPage_RecipientsReferencesTable.CellButtonClicked, AddressOf Me.RecipientsPage_RecipientsReferencesTable_CellButtonClicked
				.Add(Me.RecipientsPage_CreateButton)
				AddHandler Me.RecipientsPage_CreateButton.Clicked, AddressOf Me.RecipientsPage_CreateButton_Clicked
			End With

			'  Custom Headers
			With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SendEMailActionSheet.CustomHeadersPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components
				.Add(Me.CustomHeadersPage_CustomHeadersTable)
				AddHandler Me.CustomHeadersPage_CustomHeadersTable.CellButtonClicked, AddressOf Me.CustomHeadersPage_CustomHeadersTable_CellButtonClicked
				.Add(Me.CustomHeadersPage_CreateButton)
				AddHandler Me.CustomHeadersPage_CreateButton.Clicked, AddressOf Me.CustomHeadersPage_CreateButton_Clicked
			End With

			' Added after the four pages above, so the appearance page comes last.
			Me.InitializeAppearancePage()
		End Sub

		''' <summary>
		''' Fixed window size of 800 by 600, independent of content.
		''' </summary>
		Friend Overrides Function GetWindowWidth() As ComponentLength
			Return ComponentLength.FromAbsolute(800)
		End Function

		Friend Overrides Function GetWindowHeight() As ComponentLength
			Return ComponentLength.FromAbsolute(600)
		End Function

		''' <summary>
		''' Fills the dropdowns with choices that come from the repository and the enum rather than
		''' from the edited action.
		''' </summary>
		Protected Overrides Sub LoadSupportingData()
			MyBase.LoadSupportingData()

			'  Emails Server
			With Me.GeneralPage_EMailServerField.Items
				' Cleared first so that a repeated load replaces the list rather than appending
				' duplicates.
				.Clear()
				' Servers are listed by name; each item uses the Id string as value, the name as
				' caption and the entity itself as tag.
				For Each qEMailServer As EMailServer In RuntimeContext.Repository.QueryEntities(Of EMailServer)().OrderBy(Function(pqEMailServer) pqEMailServer.Name)
					.Add(New DropDownInput.DropDownItem(qEMailServer.Id.ToString(), qEMailServer.Name, qEMailServer))
				Next
			End With
			' Gives the dropdown a default selection; the action's own server is selected by tag
			' later in LoadEntityIntoUserInterface.
			Me.GeneralPage_EMailServerField.SelectFirstOrNone()

			'  Body Types
			Me.GeneralPage_BodyTypeField.PopulateEnumValues(Of SendEMailAction.SendEMailActionBodyType)()

			' The document list depends on the body type just populated, so it is built after that
			' dropdown is filled.
			Me.ReloadBodyReportDocumentNames()
		End Sub

		Private Sub ReloadBodyReportDocumentNames()
			' Remembers the current choice so it can be reselected by value after the list is
			' rebuilt under a possibly different file filter.
			Dim vSelectedBodyReportDocumentName As String = Me.GeneralPage_BodyReportDocumentNameField.GetSelectedValue()

			'  Build file type filter.
			Dim vFileType As Io.FileType = Io.FileType.PngImage
			Select Case Me.GeneralPage_BodyTypeField.GetSelectedTag(Of SendEMailAction.SendEMailActionBodyType)(SendEMailAction.SendEMailActionBodyType.Expression)
				Case SendEMailAction.SendEMailActionBodyType.HtmlReportDocument : vFileType = Io.FileType.HtmlDocument
				Case SendEMailAction.SendEMailActionBodyType.PngImage : vFileType = Io.FileType.PngImage
			End Select

			'  Document names.
			With Me.GeneralPage_BodyReportDocumentNameField.Items
				.Clear()
				' Candidates are the report documents created within the current action hierarchy.
				' With HtmlReportDocument selected, an HTML document and a document of Unknown
				' type are both listed, while a PNG document is skipped.
				For Each vCreatedDocumentInformation As ReportDocumentCreatingAction.CreatedReportDocumentInformation In ManagementServiceContext.GetCurrentActionHierarchy().GetCreatedReportDocumentInformations()
					If vCreatedDocumentInformation.FileType = vFileType OrElse vCreatedDocumentInformation.FileType = Io.FileType.Unknown Then
						' Because value, caption and tag are all the name, GetSelectedTag(Of
						' String) in WriteEntityFromUserInterface returns the name, and
						' SelectItemByTag in LoadEntityIntoUserInterface matches on it.
						.Add(New DropDownInput.DropDownItem(vCreatedDocumentInformation.Name, vCreatedDocumentInformation.Name, vCreatedDocumentInformation.Name))
					End If
				Next
			End With
			Me.GeneralPage_BodyReportDocumentNameField.SelectItemByValue(vSelectedBodyReportDocumentName)
		End Sub

		''' <summary>
		''' Rebuilds every row from the entity's collection; each row's tag holds the specification
		''' object so the click handlers can act on it directly.
		''' </summary>
		Private Sub ReloadAttachmentSpecificationsTable()
			With Me.AttachmentsPage_AttachmentsTable.Rows
				.Clear()
				For Each vEMailMessageAttachmentSpecification As EMailMessageAttachmentSpecification In Me.Entity.AttachmentSpecifications
					' The button cells are named "Edit" and "Delete", which are exactly the
					' strings the cell click handler switches on.
					.AddItem(New Table.TableRow(vEMailMessageAttachmentSpecification, False)).Cells.AddItems({New Table.TableTextCell(vEMailMessageAttachmentSpecification.GetCaption().GetLocalizedText(), False), New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.SendEMailActionSheet.AttachmentsPage.AttachmentSpecificationsTable.EditButton.Tooltip@]"), New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.SendEMailActionSheet.AttachmentsPage.AttachmentSpecificationsTable.DeleteButton.Tooltip@]")})
				Next
			End With
		End Sub

		Private Sub ReloadRecipientsReferencesTable()
			With Me.RecipientsPage_RecipientsReferencesTable.Rows
				.Clear()
				' Rows are sorted by type, then selector, for display only; the entity's
				' collection keeps its own order.
				For Each vEMailMessageRecipientsReference As EMailMessageRecipientsReference In Me.Entity.RecipientsReferences _
					 .Select(Function(qReference) qReference) _
					 .OrderBy(Function(qReference) qReference.Type) _
					 .ThenBy(Function(qReference) qReference.Selector)
					.AddItem(New Table.TableRow(vEMailMessageRecipientsReference, False)).Cells.AddItems(
					{New Table.TableTextCell(LocalizationSupporter.GetEnumValueCaption(vEMailMessageRecipientsReference.Type).GetLocalizedText(), False),
					 New Table.TableTextCell(LocalizationSupporter.GetEnumValueCaption(vEMailMessageRecipientsReference.Selector).GetLocalizedText(), False),
					 New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.SendEMailActionSheet.RecipientsPage.RecipientsReferencesTable.EditButton.Tooltip@]"),
					 New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.SendEMailActionSheet.RecipientsPage.RecipientsReferencesTable.DeleteButton.Tooltip@]")})
				Next
			End With
		End Sub

		''' <summary>
		''' Headers are listed in the entity collection's order, with name and value shown through
		''' ToCode.
		''' </summary>
		Private Sub ReloadCustomHeadersTable()
			With Me.CustomHeadersPage_CustomHeadersTable.Rows
				.Clear()
				For Each vCustomHeader As CustomEMailMessageHeader In Me.Entity.CustomEMailMessageHeaders _
				   .Select(Function(qCustomHeader) qCustomHeader)
					.AddItem(New Table.TableRow(vCustomHeader, False)).Cells.AddItems(
					{New Table.TableTextCell(vCustomHeader.Name.ToCode(), False),
					New Table.TableTextCell(vCustomHeader.Value.ToCode(), False),
					 New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.SendEMailActionSheet.CustomHeadersPage.CustomHeadersTable.EditButton.Tooltip@]"),
					 New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.SendEMailActionSheet.CustomHeadersPage.CustomHeadersTable.DeleteButton.Tooltip@]")})
				Next
			End With
		End Sub

		''' <summary>
		''' Copies every stored value into the fields, including the custom addresses even while
		''' their fields are disabled, and then rebuilds the three tables from the entity's
		''' collections.
		''' </summary>
		Protected Overrides Sub LoadEntityIntoUserInterface()
			MyBase.LoadEntityIntoUserInterface()

			Me.GeneralPage_EMailServerField.SelectItemByTag(Me.Entity.EMailServer)
			Me.GeneralPage_UseCustomSenderAndReplyToEMailAddressesField.Checked = Me.Entity.UseCustomSenderAndReplyToEMailAddresses
			Me.GeneralPage_CustomSenderEMailAddressField.Expression = Me.Entity.CustomSenderEMailAddress
			Me.GeneralPage_CustomReplyToEMailAddressField.Expression = Me.Entity.CustomReplyToEMailAddress
			Me.GeneralPage_SendEMailEvenIfThereAreNotAttachmentsField.Checked = Me.Entity.SendEMailEvenIfThereAreNoAttachments
			Me.GeneralPage_SubjectField.Expression = Me.Entity.Subject
			Me.GeneralPage_BodyTypeField.SelectItemByTag(Me.Entity.BodyType)
			Me.GeneralPage_BodyExpressionField.Expression = Me.Entity.BodyExpression
			' Matched by tag, which for this dropdown is the document name string.
			Me.GeneralPage_BodyReportDocumentNameField.SelectItemByTag(Me.Entity.BodyReportDocumentName)

			Me.ReloadAttachmentSpecificationsTable()
			Me.ReloadRecipientsReferencesTable()
			Me.ReloadCustomHeadersTable()
		End Sub

		''' <summary>
		''' Writes fields back into the entity, storing only the values that the current server and
		''' body type actually use.
		''' </summary>
		Protected Overrides Sub WriteEntityFromUserInterface()
			MyBase.WriteEntityFromUserInterface()

			Me.Entity.EMailServer = Me.GeneralPage_EMailServerField.GetSelectedTag(Of EMailServer)()
			' Custom addresses are kept only when a server is selected and supports them; in every
			' other case the flag is forced to False and both addresses become Nothing, whatever
			' the checkbox shows.
			If Me.Entity.EMailServer IsNot Nothing AndAlso Me.Entity.EMailServer.SupportsSenderAndReplyToEMailAddresses() Then
				Me.Entity.UseCustomSenderAndReplyToEMailAddresses = Me.GeneralPage_UseCustomSenderAndReplyToEMailAddressesField.Checked
				' With the option off, both address expressions are cleared so that no earlier
				' value remains stored.
				If Me.Entity.UseCustomSenderAndReplyToEMailAddresses Then
					Me.Entity.CustomSenderEMailAddress = Me.GeneralPage_CustomSenderEMailAddressField.Expression
					Me.Entity.CustomReplyToEMailAddress = Me.GeneralPage_CustomReplyToEMailAddressField.Expression
				Else
					Me.Entity.CustomSenderEMailAddress = Nothing
					Me.Entity.CustomReplyToEMailAddress = Nothing
				End If
			Else
				Me.Entity.UseCustomSenderAndReplyToEMailAddresses = False
				Me.Entity.CustomSenderEMailAddress = Nothing
				Me.Entity.CustomReplyToEMailAddress = Nothing
			End If
			Me.Entity.SendEMailEvenIfThereAreNoAttachments = Me.GeneralPage_SendEMailEvenIfThereAreNotAttachmentsField.Checked
			Me.Entity.Subject = Me.GeneralPage_SubjectField.Expression
			' Falls back to Expression when nothing is selected, the same default used in
			' ReloadBodyReportDocumentNames and UpdateUserInterface.
			Me.Entity.BodyType = Me.GeneralPage_BodyTypeField.GetSelectedTag(Of SendEMailAction.SendEMailActionBodyType)(SendEMailAction.SendEMailActionBodyType.Expression)
			' Only the body source matching the type is kept: an Expression body clears the
			' document name to String.Empty, while both document types set BodyExpression to
			' Nothing.
			Select Case Me.Entity.BodyType
				Case SendEMailAction.SendEMailActionBodyType.Expression
					Me.Entity.BodyExpression = Me.GeneralPage_BodyExpressionField.Expression
					Me.Entity.BodyReportDocumentName = String.Empty
				Case SendEMailAction.SendEMailActionBodyType.HtmlReportDocument
					Me.Entity.BodyExpression = Nothing
					Me.Entity.BodyReportDocumentName = Me.GeneralPage_BodyReportDocumentNameField.GetSelectedTag(Of String)()
				Case SendEMailAction.SendEMailActionBodyType.PngImage
					Me.Entity.BodyExpression = Nothing
					Me.Entity.BodyReportDocumentName = Me.GeneralPage_BodyReportDocumentNameField.GetSelectedTag(Of String)()
			End Select
		End Sub

		''' <summary>
		''' Refreshes dependent state after a change to the server or body-type dropdown.
		''' </summary>
		Protected Overrides Sub UpdateUserInterface()
			MyBase.UpdateUserInterface()

			'  Update service.
			If Me.GeneralPage_EMailServerField.GetSelectedTag(Of EMailServer)() Is Nothing OrElse Not Me.GeneralPage_EMailServerField.GetSelectedTag(Of EMailServer)().SupportsSenderAndReplyToEMailAddresses() Then
				Me.GeneralPage_UseCustomSenderAndReplyToEMailAddressesField.Checked = False
				Me.GeneralPage_UseCustomSenderAndReplyToEMailAddressesField.Enabled = False
			Else
				' Otherwise the checkbox is enabled only if the user holds the custom sender
				' permission in the session's current workspace; its checked state is left
				' unchanged.
				Me.GeneralPage_UseCustomSenderAndReplyToEMailAddressesField.Enabled = ServiceRequestContext.User.HasWorkspaceAuthorization(UiServiceRequestContext.Session.CurrentWorkspace, WorkspaceAuthorization.WorkspacePermission.SpecifyCustomSenderAndReplyToEMailAddresses)
			End If

			' The document-based types reload the document list before showing it, so it matches
			' the type just chosen; the Expression case only hides the list.
			Select Case Me.GeneralPage_BodyTypeField.GetSelectedTag(Of SendEMailAction.SendEMailActionBodyType)(SendEMailAction.SendEMailActionBodyType.Expression)
				Case SendEMailAction.SendEMailActionBodyType.Expression
					Me.GeneralPage_BodyExpressionField.Visible = True
					Me.GeneralPage_BodyReportDocumentNameField.Visible = False
				Case SendEMailAction.SendEMailActionBodyType.HtmlReportDocument
					Me.ReloadBodyReportDocumentNames()
					Me.GeneralPage_BodyExpressionField.Visible = False
					Me.GeneralPage_BodyReportDocumentNameField.Visible = True
				Case SendEMailAction.SendEMailActionBodyType.PngImage
					Me.ReloadBodyReportDocumentNames()
					Me.GeneralPage_BodyExpressionField.Visible = False
					Me.GeneralPage_BodyReportDocumentNameField.Visible = True
			End Select
		End Sub
#End Region

#Region "Event Methods"
		''' <summary>
		''' pSender is the clicked button cell's name, and pData identifies the row whose tag holds
		''' the attachment specification.
		''' </summary>
		Private Sub AttachmentsPage_AttachmentSpecificationsTable_CellButtonClicked(pSender As String, pData As String)
			Select Case pSender
				Case "Edit"
					' Edits the existing specification object in place, so only the table needs
					' rebuilding, and only when the window reports changed data.
					Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(DirectCast(Me.AttachmentsPage_AttachmentsTable.GetRow(pData).Tag, EMailMessageAttachmentSpecification),
										  Sub(pResult)
											  If pResult.HasDataBeenChanged Then Me.ReloadAttachmentSpecificationsTable()
										  End Sub))
				Case "Delete"
					' Deletion waits for confirmation; a cancelled dialog leaves both the
					' collection and the table untouched.
					Me.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(),
										  Sub(pResult)
											  If Not pResult.HasBeenCancelled Then
												  ' The row is looked up when the dialog returns, not
												  ' when the button was clicked, and its tagged
												  ' specification is removed from the entity before
												  ' the table is rebuilt.
												  Me.Entity.AttachmentSpecifications.Remove(DirectCast(Me.AttachmentsPage_AttachmentsTable.GetRow(pData).Tag, EMailMessageAttachmentSpecification))
												  Me.ReloadAttachmentSpecificationsTable()
											  End If
										  End Sub))
			End Select
		End Sub

		''' <summary>
		''' Same edit and delete flow as for attachments, applied to the entity's recipient
		''' references.
		''' </summary>
		Private Sub RecipientsPage_RecipientsReferencesTable_CellButtonClicked(pSender As String, pData As String)
			Select Case pSender
				Case "Edit"
					Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(DirectCast(Me.RecipientsPage_RecipientsReferencesTable.GetRow(pData).Tag, EMailMessageRecipientsReference),
										  Sub(pResult)
											  ' Rebuilding also re-sorts the rows by type and
											  ' selector, in case the edit changed either.
											  If pResult.HasDataBeenChanged Then Me.ReloadRecipientsReferencesTable()
										  End Sub))
				Case "Delete"
					Me.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(),
										  Sub(pResult)
											  If Not pResult.HasBeenCancelled Then
												  Me.Entity.RecipientsReferences.Remove(DirectCast(Me.RecipientsPage_RecipientsReferencesTable.GetRow(pData).Tag, EMailMessageRecipientsReference))
												  Me.ReloadRecipientsReferencesTable()
											  End If
										  End Sub))
			End Select
		End Sub

		''' <summary>
		''' Same edit and delete flow, applied to the entity's custom headers.
		''' </summary>
		Private Sub CustomHeadersPage_CustomHeadersTable_CellButtonClicked(pSender As String, pData As String)
			Select Case pSender
				Case "Edit"
					Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(DirectCast(Me.CustomHeadersPage_CustomHeadersTable.GetRow(pData).Tag, CustomEMailMessageHeader),
										  Sub(pResult)
											  If pResult.HasDataBeenChanged Then Me.ReloadCustomHeadersTable()
										  End Sub))
				Case "Delete"
					Me.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(),
										  Sub(pResult)
											  If Not pResult.HasBeenCancelled Then
												  Me.Entity.CustomEMailMessageHeaders.Remove(DirectCast(Me.CustomHeadersPage_CustomHeadersTable.GetRow(pData).Tag, CustomEMailMessageHeader))
												  Me.ReloadCustomHeadersTable()
											  End If
										  End Sub))
			End Select
		End Sub

		''' <summary>
		''' Opens a window for a new attachment specification; the result is added to the entity
		''' only when the window reports changed data, so a window closed without changes adds
		''' nothing.
		''' </summary>
		Private Sub AttachmentsPage_CreateButton_Clicked()
			Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(EMailMessageAttachmentSpecification),
								  Sub(pResult)
									  If pResult.HasDataBeenChanged Then
										  Me.Entity.AttachmentSpecifications.Add(DirectCast(pResult.Entity, EMailMessageAttachmentSpecification))
										  Me.ReloadAttachmentSpecificationsTable()
									  End If
								  End Sub))
		End Sub

		''' <summary>
		''' Same create flow for a recipient reference; the rebuilt table places the new row in type
		''' and selector order.
		''' </summary>
		Private Sub RecipientsPage_CreateButton_Clicked()
			Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(EMailMessageRecipientsReference),
								  Sub(pResult)
									  If pResult.HasDataBeenChanged Then
										  Me.Entity.RecipientsReferences.Add(DirectCast(pResult.Entity, EMailMessageRecipientsReference))
										  Me.ReloadRecipientsReferencesTable()
									  End If
								  End Sub))
		End Sub

		''' <summary>
		''' Same create flow for a custom header, appended to the entity's collection and therefore
		''' shown last.
		''' </summary>
		Private Sub CustomHeadersPage_CreateButton_Clicked()
			Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(CustomEMailMessageHeader),
								  Sub(pResult)
									  If pResult.HasDataBeenChanged Then
										  Me.Entity.CustomEMailMessageHeaders.Add(DirectCast(pResult.Entity, CustomEMailMessageHeader))
										  Me.ReloadCustomHeadersTable()
									  End If
								  End Sub))
		End Sub
#End Region

	End Class
End Namespace
