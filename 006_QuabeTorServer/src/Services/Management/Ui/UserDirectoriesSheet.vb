' Builds a management window sheet that lists every user directory in the repository, sorted by
' name, in a six-column table: name, type caption and four row action buttons. The constructor
' wires the table and create-button handlers, adds a Close header button and fills the table once.
' Row buttons are dispatched by their key: edit opens an entity window, synchronize runs the
' directory's synchronization and reports the outcome in a notification dialog, delete goes
' through UiSupporter with a reload callback, and view dependencies opens a DependenciesSheet.
' Creating is a two-step path: a type browser window, then an entity window for the chosen type.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui
''' <summary>Represents the sheet for browsing user directories.</summary>
Friend Class UserDirectoriesSheet
  Inherits WindowSheet

#Region "Constructors"
  Friend Sub New()
    ' The title is a bracketed localization key, resolved by the UI layer rather than shown
    ' literally.
    MyBase.New(Symbol.UserDirectory, "[@ManagementService.Ui.UserDirectoriesSheet.Title@]")

    ' One "List" page holds a single group, and the With block targets that group's components, so
    ' the table is placed first and the create button below it.
    With Me.Pages.AddItem(New SheetPage("List")).Components.AddItem(New Group).CastAs(Of Group).Components
      .Add(Me.ListPage_UserDirectoriesTable)
      ' The handler receives the clicked cell button's key as pSender and the row's data as pData.
      AddHandler Me.ListPage_UserDirectoriesTable.CellButtonClicked, AddressOf ListPage_UserDirectoriesTable_CellButtonClicked
      .Add(Me.ListPage_CreateButton) : AddHandler Me.ListPage_CreateButton.Clicked, AddressOf ListPage_CreateButton_Clicked
    End With

    ' The page must exist before it can be selected, so this follows the page setup.
    Me.SelectedPage = Me.Pages.First

    Me.HeaderButtons.Add(New Button(Symbol.Okay, "[@ManagementService.Ui.UserDirectoriesSheet.HeaderButton.Close.Tooltip@]"))
    ' The key "Close" is the value UserDirectoriesSheet_HeaderButtonClicked matches on.
    Me.HeaderButtons.Last.Key = "Close"

    AddHandler Me.HeaderButtonClicked, AddressOf UserDirectoriesSheet_HeaderButtonClicked

    ' The table is filled once here; later fills happen only through the delete callback and
    ' UserDirectoryWindow_Closed.
    Me.ReloadUserDirectoriesTable()
  End Sub
#End Region

#Region "Methods"
  Friend Overrides Function GetWindowWidth() As ComponentLength
    Return ComponentLength.FromAbsolute(750)
  End Function
  Friend Overrides Function GetWindowHeight() As ComponentLength
    Return ComponentLength.FromAbsolute(375)
  End Function

  ''' <summary>
  ''' Rebuilds the table from scratch: clears all rows, then adds one row per directory in name
  ''' order. Each row is tagged with its entity, which the Edit and Synchronize handlers read back
  ''' through GetRow(pData).Tag.
  ''' </summary>
  Private Sub ReloadUserDirectoriesTable()
    Dim vTypeCaption As String = String.Empty
    Dim vRows As ComponentCollection(Of Table.TableRow)

    vRows = Me.ListPage_UserDirectoriesTable.Rows

    vRows.Clear()

    For Each vUserDirectory As UserDirectory In From qUserDirectory In Runtime.RuntimeContext.Repository.QueryEntities(Of UserDirectory)()
                                                Order By qUserDirectory.Name
      ' The Select Case compares the exact runtime type, so a subclass of one of the four listed
      ' types matches none of the cases.
      Select Case vUserDirectory.GetType
        Case GetType(ActiveDirectoryUserDirectory) : vTypeCaption = "[@Core.Phrase.UserDirectoryType.ActiveDirectory@]"
        Case GetType(AzureAdUserDirectory) : vTypeCaption = "[@Core.Phrase.UserDirectoryType.AzureAd@]"
        Case GetType(CsvFileUserDirectory) : vTypeCaption = "[@Core.Phrase.UserDirectoryType.CsvFile@]"
        Case GetType(XmlFileUserDirectory) : vTypeCaption = "[@Core.Phrase.UserDirectoryType.XmlFile@]"
      End Select

      ' Delete and ViewDependencies parse the same pData as a Guid to query the entity again, so
      ' the row's data must be the directory's id in Guid text form.
      With vRows.AddItem(New Table.TableRow(vUserDirectory))
        With .Cells
          ' The six cells line up with the six columns. The button keys "Edit", "Synchronize",
          ' "Delete" and "ViewDependencies" are the values the cell handler switches on.
          .AddItems({New Table.TableTextCell(vUserDirectory.Name, False),
                     New Table.TableTextCell(vTypeCaption, False),
                     New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.UserDirectoriesSheet.ListPage.UserDirectoriesTable.EditButton.Tooltip@]"),
                     New Table.TableButtonCell("Synchronize", Symbol.Refresh, "[@ManagementService.Ui.UserDirectoriesSheet.ListPage.UserDirectoriesTable.SynchronizeButton.Tooltip@]"),
                     New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.UserDirectoriesSheet.ListPage.UserDirectoriesTable.DeleteButton.Tooltip@]"),
                     New Table.TableButtonCell("ViewDependencies", Symbol.Dependencies, "[@ManagementService.Ui.UserDirectoriesSheet.ListPage.UserDirectoriesTable.ViewDependenciesButton.Tooltip@]")})
        End With
      End With
    Next
  End Sub
  ''' <summary>
  ''' The exception's message and stack trace are carried into the notification; the empty array
  ''' means the message key takes no arguments.
  ''' </summary>
  Private Function CreateUserDirectorySynchronizationFailedUiNotification(ByVal pException As Exception) As Notification
    Return New Notification(Notification.NotificationType.Exception, "ManagementService.Ui.UserDirectoriesSheet.Notification.UserDirectorySynchronizationFailed", New Localization.LocalizableString() {}, pException.Message, NotificationSupporter.GetStackTrace(pException))
  End Function
  Private Function CreateUserDirectorySynchronizationSuccessfulUiNotification() As Notification
    Return New Notification(Notification.NotificationType.Information, "ManagementService.Ui.UserDirectoriesSheet.Notification.UserDirectorySynchronizationSuccessful", New Localization.LocalizableString() {}, String.Empty, String.Empty)
  End Function

  Private Sub UserDirectoriesSheet_HeaderButtonClicked(ByVal pSender As String)
    Select Case pSender
      Case "Close" : Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Nothing, False, False))
    End Select
  End Sub
  Private Sub ListPage_UserDirectoriesTable_CellButtonClicked(ByVal pSender As String,
                                                                ByVal pData As String)
    Select Case pSender
      Case "Edit" : Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(CType(Me.ListPage_UserDirectoriesTable.GetRow(pData).Tag, Persistency.Entity), AddressOf Me.UserDirectoryWindow_Closed))
      Case "Synchronize"
        ' Synchronize runs inline, so the success dialog appears only when it returns without
        ' throwing. Any exception shows the failure dialog instead, and the table is not reloaded
        ' in either case.
        Try : CType(Me.ListPage_UserDirectoriesTable.GetRow(pData).Tag, UserDirectory).Synchronize(Nothing)
          Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateUserDirectorySynchronizationSuccessfulUiNotification))
        Catch vEx As Exception : Me.Page.DisplayNotificationDialog(New NotificationDialog(Me.CreateUserDirectorySynchronizationFailedUiNotification(vEx)))
        End Try
      ' The entity is queried by id instead of being taken from the row tag.
      ' ReloadUserDirectoriesTable is passed as the callback so the list is refreshed after the
      ' deletion.
      Case "Delete" : UiSupporter.DeleteEntity(Runtime.RuntimeContext.Repository.QueryEntity(Of UserDirectory)(New Guid(pData)), AddressOf Me.ReloadUserDirectoriesTable)
      Case "ViewDependencies" : Me.Page.DisplayWindow(New Window(New DependenciesSheet(Runtime.RuntimeContext.Repository.QueryEntity(Of UserDirectory)(New Guid(pData)))))
    End Select
  End Sub
  Private Sub ListPage_CreateButton_Clicked(ByVal pSender As String)
    ' Step one of creation: the browser window lets the user pick a directory type and hands the
    ' result to BrowseUserDirectoryTypeWindow_Closed.
    Me.Page.DisplayWindow(BrowserSheet.CreateUserDirectoryTypeBrowserWindow(AddressOf Me.BrowseUserDirectoryTypeWindow_Closed))
  End Sub

  Private Sub BrowseUserDirectoryTypeWindow_Closed(ByVal pResult As Window.WindowResult)
    ' The browser's Tag carries the chosen Type. The entity window for that type reuses the same
    ' close handler as Edit.
    If Not pResult.HasBeenCancelled Then Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(CType(pResult.Tag, Type), AddressOf Me.UserDirectoryWindow_Closed))
  End Sub
  Private Sub UserDirectoryWindow_Closed(ByVal pResult As Window.WindowResult)
    ' Edit and create windows both end here, and the table is rebuilt only when the window reports
    ' changed data.
    If pResult.HasDataBeenChanged Then Me.ReloadUserDirectoriesTable()
  End Sub
#End Region

#Region "ListPage"
  ''' <summary>
  ''' Name and type share the flexible width at 50% each; the four button columns are fixed at 20
  ''' pixels with empty titles.
  ''' </summary>
  Private ReadOnly ListPage_UserDirectoriesTable As New Table(New Table.TableColumn() {New Table.TableColumn("[@ManagementService.Ui.UserDirectoriesSheet.ListPage.UserDirectoriesTable.NameColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left),
                                                                                      New Table.TableColumn("[@ManagementService.Ui.UserDirectoriesSheet.ListPage.UserDirectoriesTable.TypeColumn.Title@]", ComponentLength.FromPercentage(50), ControlHorizontalAlignment.Left),
                                                                                      New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                                                                                      New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                                                                                      New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                                                                                      New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})
  Private ReadOnly ListPage_CreateButton As New Button(Symbol.Create, "[@ManagementService.Ui.UserDirectoriesSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.UserDirectoriesSheet.ListPage.CreateButton.Tooltip@]")
#End Region
End Class
End Namespace
