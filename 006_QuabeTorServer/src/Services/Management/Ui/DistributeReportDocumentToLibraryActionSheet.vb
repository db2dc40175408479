' Provides the editing sheet for an action that distributes one report document to a library. It
' has a General page with a dropdown of report document names, a table of recipients references
' with edit and delete buttons, and a button that creates a reference. LoadSupportingData fills
' the dropdown from the documents created in the current action hierarchy. SelectItemByTag in
' LoadEntityIntoUserInterface can only match names already put there. WriteEntityFromUserInterface
' writes back only the selected name. The reference list is changed directly on the entity inside
' dialog callbacks, and the table is then rebuilt from that list.
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class DistributeReportDocumentToLibraryActionSheet
    Inherits ActionSheet(Of DistributeReportDocumentToLibraryAction)

    ''' <summary>
    ''' Each item uses the document name as value, text and tag, so the selected tag is the name
    ''' itself.
    ''' </summary>
    Private _GeneralPage_ReportDocumentNameField As New DropDownField("[@ManagementService.Ui.DistributeReportDocumentToLibraryActionSheet.GeneralPage.ReportDocumentNameField.Title@]")
    ''' <summary>
    ''' The selector caption column takes the full remaining width; the two fixed 20-unit columns
    ''' hold the Edit and Delete button cells built in ReloadRecipientsReferencesTable.
    ''' </summary>
    Private _GeneralPage_RecipientsReferencesTable As New Table(New Table.TableColumn("[@ManagementService.Ui.DistributeReportDocumentToLibraryActionSheet.GeneralPage.RecipientsReferencesTable.SelectorColumn.Title@]", ComponentLength.FromPercentage(100.0), ControlHorizontalAlignment.Left),
                                                                New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20.0), ControlHorizontalAlignment.Center),
                                                                New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20.0), ControlHorizontalAlignment.Center))
    ''' <summary>
    ''' Clicking this runs CreateNewReference, wired up in InitializeUi.
    ''' </summary>
    Private _GeneralPage_CreateRecipientsReferenceButton As New Button(Symbol.Create, "[@ManagementService.Ui.DistributeReportDocumentToLibraryActionSheet.GeneralPage.CreateRecipientsReferenceButton.Caption@]", "[@ManagementService.Ui.DistributeReportDocumentToLibraryActionSheet.GeneralPage.CreateRecipientsReferenceButton.Tooltip@]")

    Private ReadOnly Property GeneralPage_ReportDocumentNameField As DropDownField
      Get
        Return _GeneralPage_ReportDocumentNameField
      End Get
    End Property
    Private ReadOnly Property GeneralPage_RecipientsReferencesTable As Table
      Get
        Return _GeneralPage_RecipientsReferencesTable
      End Get
    End Property
    Private ReadOnly Property GeneralPage_CreateRecipientsReferenceButton As Button
      Get
        Return _GeneralPage_CreateRecipientsReferenceButton
      End Get
    End Property

    Friend Sub New()
      MyClass.New(Nothing)
    End Sub

    ''' <summary>
    ''' VB runs the field initializers right after MyBase.New, so every control above already exists
    ''' when Initialize runs.
    ''' </summary>
    Friend Sub New(pDistributeReportDocumentToLibraryAction As DistributeReportDocumentToLibraryAction)
      MyBase.New(Symbol.Report, pDistributeReportDocumentToLibraryAction)

      Initialize()
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' The chain adds the General page, adds one Group to it, and points the With block at that
      ' group's component collection.
      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.DistributeReportDocumentToLibraryActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(GeneralPage_ReportDocumentNameField)
        ' The table is stretched to fill the group so the list gets the space the fixed window
        ' leaves.
        With GeneralPage_RecipientsReferencesTable
          .Width = ComponentLength.FromPercentage(100.0)
          .Height = ComponentLength.FromPercentage(100.0)
        End With
        .Add(GeneralPage_RecipientsReferencesTable)
        ' Cell buttons report their id ("Edit" or "Delete") and their row, and the handler below
        ' dispatches on the id.
        AddHandler GeneralPage_RecipientsReferencesTable.CellButtonClicked, AddressOf GeneralPage_RecipientsReferencesTable_CellButtonClicked
        .Add(GeneralPage_CreateRecipientsReferenceButton)
        AddHandler GeneralPage_CreateRecipientsReferenceButton.Clicked, AddressOf CreateNewReference
      End With

      InitializeAppearancePage()
    End Sub

    ''' <summary>
    ''' The window has a fixed size of 700 by 500 units.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700.0)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(500.0)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      With GeneralPage_ReportDocumentNameField.Items
        ' The dropdown is cleared first so a repeated load replaces the items instead of appending
        ' duplicates.
        .Clear()

        For Each qCreatedReportDocument In ManagementServiceContext.GetCurrentActionHierarchy.GetCreatedReportDocumentInformations
          .Add(New DropDownInput.DropDownItem(qCreatedReportDocument.Name, qCreatedReportDocument.Name, qCreatedReportDocument.Name))
        Next
      End With

      ' This selects the first document, or nothing when the hierarchy has created no documents.
      GeneralPage_ReportDocumentNameField.SelectFirstOrNone()
    End Sub

    ''' <summary>
    ''' Rebuilds every row from Entity.RecipientsReferences. Each row's Tag holds the reference
    ''' object itself, which the cell button handler reads back through GetRow(pData).Tag.
    ''' </summary>
    Private Sub ReloadRecipientsReferencesTable()
      With GeneralPage_RecipientsReferencesTable.Rows
        .Clear()

        ' Sorting by selector only affects the display order; the entity's list keeps its own
        ' order.
        For Each qReference In (From qItem In Entity.RecipientsReferences Order By qItem.Selector)
          ' The first cell shows the localized caption of the selector enum value, and the two
          ' button cells carry the ids that the click handler matches on.
          .AddItem(New Table.TableRow(qReference)).Cells.AddItems(New Table.TableTextCell(LocalizationSupporter.GetEnumValueCaption(qReference.Selector).GetLocalizedText),
                                                                  New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.DistributeReportDocumentToLibraryActionSheet.GeneralPage.RecipientsReferencesTable.EditButton.Tooltip@]"),
                                                                  New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.DistributeReportDocumentToLibraryActionSheet.GeneralPage.RecipientsReferencesTable.DeleteButton.Tooltip@]"))
        Next
      End With
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      GeneralPage_ReportDocumentNameField.SelectItemByTag(Entity.ReportDocumentName)

      ReloadRecipientsReferencesTable()
    End Sub
    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' Only the document name is copied here, because reference changes have already been applied
      ' to the entity's list by the dialog callbacks.
      Entity.ReportDocumentName = GeneralPage_ReportDocumentNameField.GetSelectedTag(Of String)
    End Sub

    ''' <summary>
    ''' pSender is the button id of the clicked cell and pData identifies its row in the table.
    ''' </summary>
    Private Sub GeneralPage_RecipientsReferencesTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "Edit"
          ' The window receives the very reference object stored in the row tag. The list is not
          ' touched here; on any result that was not cancelled, only the table is rebuilt to show
          ' the current selector.
          Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(CType(GeneralPage_RecipientsReferencesTable.GetRow(pData).Tag, LibraryReportDocumentRecipientsReference),
                                                                                Sub(pResult As Window.WindowResult)
                                                                                  If Not pResult.HasBeenCancelled Then
                                                                                    ReloadRecipientsReferencesTable()
                                                                                  End If
                                                                                End Sub))
        Case "Delete"
          ' Removal waits for the confirmation dialog. The row is looked up again inside the
          ' callback, and a cancelled dialog leaves the list as it was.
          Page.DisplayNotificationDialog(New NotificationDialog(Data.Notification.CreateReallyDeleteThisItemUiNotification, Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                                                                                              If Not pResult.HasBeenCancelled Then
                                                                                                                                Entity.RecipientsReferences.Remove(CType(GeneralPage_RecipientsReferencesTable.GetRow(pData).Tag, LibraryReportDocumentRecipientsReference))
                                                                                                                                ReloadRecipientsReferencesTable()
                                                                                                                              End If
                                                                                                                            End Sub))
      End Select
    End Sub

    ''' <summary>
    ''' A window is opened for a new reference by type. Its entity is added only when
    ''' HasDataBeenChanged is true, so closing without changes adds nothing, unlike Edit, which
    ''' checks HasBeenCancelled.
    ''' </summary>
    Private Sub CreateNewReference()
      Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(LibraryReportDocumentRecipientsReference), Sub(pResult As Window.WindowResult)
                                                                                                                                 If pResult.HasDataBeenChanged Then
                                                                                                                                   Entity.RecipientsReferences.Add(CType(pResult.Entity, LibraryReportDocumentRecipientsReference))
                                                                                                                                   ReloadRecipientsReferencesTable()
                                                                                                                                 End If
                                                                                                                               End Sub))
    End Sub
  End Class
End Namespace
