' Shows the deployment configuration as an editable sheet whose one page lists its deployment
' profiles in a table with a create button below it. The configuration comes from
' DeploymentConfiguration.Read() and is held by the base EntitySheet as Entity. Edit and create
' open entity windows, and delete first asks for confirmation. Every handler changes
' Entity.Profiles directly and then rebuilds the whole table through ReloadProfilesTable, so the
' table always reflects the current list.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui
Friend Class DeploymentConfigurationSheet
    Inherits EntitySheet(Of DeploymentConfiguration)

    Private ReadOnly Property ProfilesPage_ProfilesTable As Table
    Private ReadOnly Property ProfilesPage_CreateButton As Button

    ''' <summary>
    ''' The table has four columns: name and host share the width at 50% each, and two fixed 20-unit
    ''' columns hold the edit and delete buttons. ReloadProfilesTable must add its cells in this
    ''' same column order.
    ''' </summary>
    Friend Sub New()
        MyBase.New(Symbol.Deployment, DeploymentConfiguration.Read())

        ' TRANSLATORS: Deployment configuration sheet.
        ProfilesPage_ProfilesTable = New Table({ ' TRANSLATORS: Deployment profile name table column title.
            New Table.TableColumn("[@ManagementService.Ui.DeploymentConfigurationSheet.ProfilesPage.ProfilesTable.NameColumn.Title@]", ComponentLength.FromPercentage(50.0R), ControlHorizontalAlignment.Left), ' TRANSLATORS: Profile host table column title.
            New Table.TableColumn("[@ManagementService.Ui.DeploymentConfigurationSheet.ProfilesPage.ProfilesTable.HostColumn.Title@]", ComponentLength.FromPercentage(50.0R), ControlHorizontalAlignment.Left),
            New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20.0R), ControlHorizontalAlignment.Center),
            New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20.0R), ControlHorizontalAlignment.Center)})

        ' TRANSLATORS: Deployment configuration sheet.
        ProfilesPage_CreateButton = New Button(Symbol.Create, "[@ManagementService.Ui.DeploymentConfigurationSheet.ProfilesPage.CreateButton.Caption@]", "[@ManagementService.Ui.DeploymentConfigurationSheet.ProfilesPage.CreateButton.Tooltip@]")

        ' InitializeUi below adds both controls to the page and attaches handlers to them, so both
        ' must be assigned before this call.
        Initialize()
    End Sub

    Protected Overrides Sub InitializeUi()
        MyBase.InitializeUi()

        ' Adds a new page, puts a Group on it and opens a With on that group's component
        ' collection, so each .Add inside the block places a control in the group.
        With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.DeploymentConfigurationSheet.ProfilesPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components
            With ProfilesPage_ProfilesTable
                .Width = ComponentLength.FromPercentage(100)
                .Height = ComponentLength.FromPercentage(100)
            End With
            .Add(ProfilesPage_ProfilesTable)

            ' pSender is the identifier given to a TableButtonCell in ReloadProfilesTable, either
            ' "Edit" or "Delete", so those strings must match the cases here. pData finds the row,
            ' and the cast expects the row's Tag to be the DeploymentProfile that the row was
            ' built from.
            AddHandler ProfilesPage_ProfilesTable.CellButtonClicked, Sub(pSender As String, pData As String)
                                                                         Select Case pSender
                                                                             Case "Edit"
                                                                                 Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(DirectCast(ProfilesPage_ProfilesTable.GetRow(pData).Tag, DeploymentProfile),
                                                                                                                                                   Sub(pResult As Window.WindowResult)
                                                                                                                                                       ' The table is rebuilt only when the window reports
                                                                                                                                                       ' a change, so an edited name or host appears in its
                                                                                                                                                       ' re-sorted position.
                                                                                                                                                       If pResult.HasDataBeenChanged Then
                                                                                                                                                           ReloadProfilesTable()
                                                                                                                                                       End If
                                                                                                                                                   End Sub))

                                                                             Case "Delete"
                                                                                 Page.DisplayNotificationDialog(New NotificationDialog(Data.Notification.CreateReallyDeleteThisItemUiNotification(),
                                                                                                                                  Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                                                                                                      If Not pResult.HasBeenCancelled Then
                                                                                                                                          ' The row is looked up again inside the callback,
                                                                                                                                          ' which runs only after the user confirms. The
                                                                                                                                          ' profile is then removed from the entity's list and
                                                                                                                                          ' the table is rebuilt without it.
                                                                                                                                          Entity.Profiles.Remove(DirectCast(ProfilesPage_ProfilesTable.GetRow(pData).Tag, DeploymentProfile))
                                                                                                                                          ReloadProfilesTable()
                                                                                                                                      End If
                                                                                                                                  End Sub))
                                                                         End Select
                                                                     End Sub

            .Add(ProfilesPage_CreateButton)
            AddHandler ProfilesPage_CreateButton.Clicked, Sub(pSender As String)
                                                              ' The window receives a type rather than an existing
                                                              ' profile, and the new profile comes back in
                                                              ' pResult.Entity.
                                                              Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(DeploymentProfile),
                                                                                                                                Sub(pResult As Window.WindowResult)
                                                                                                                                    If pResult.HasDataBeenChanged Then
                                                                                                                                        ' Nothing is added when the window closes without
                                                                                                                                        ' changes, so cancelling a create leaves
                                                                                                                                        ' Entity.Profiles unchanged.
                                                                                                                                        Entity.Profiles.Add(CType(CObj(pResult.Entity), DeploymentProfile))

                                                                                                                                        ReloadProfilesTable()
                                                                                                                                    End If
                                                                                                                                End Sub))
                                                          End Sub

            SelectedPage = Pages.First()
        End With

    End Sub

    ''' <summary>
    ''' The window size is fixed at 550 by 400 units, whatever the content.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
        Return ComponentLength.FromAbsolute(550.0R)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
        Return ComponentLength.FromAbsolute(400.0R)
    End Function

    ''' <summary>
    ''' Rebuilds the table from scratch instead of patching single rows, which keeps the rows
    ''' matching Entity.Profiles after any add, edit or delete.
    ''' </summary>
    Private Sub ReloadProfilesTable()
        With ProfilesPage_ProfilesTable.Rows
            ' Clear table.
            .Clear()

            ' OrderBy returns a sorted sequence and does not reorder Entity.Profiles, so the rows
            ' appear sorted by name while the list keeps its own order. For example, profiles
            ' added as "b" and then "a" show as "a" then "b". Each row is built from its profile,
            ' which supplies the Tag the click handler reads back.
            For Each qProfile As DeploymentProfile In Entity.Profiles.Select(Function(pProfile) pProfile).OrderBy(Function(pProfile) pProfile.Name)
                .AddItem(New Table.TableRow(qProfile)).Cells.AddItems({
                    New Table.TableTextCell(qProfile.Name, False),
                    New Table.TableTextCell(qProfile.Host, False),
                    New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.DeploymentConfigurationSheet.ProfilesPage.ProfilesTable.EditButton.Tooltip@]"),
                    New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.DeploymentConfigurationSheet.ProfilesPage.ProfilesTable.DeleteButton.Tooltip@]")})
            Next
        End With
    End Sub

    ''' <summary>
    ''' Loading the entity only needs to fill the profile table, because it is the only control on
    ''' the page that shows data.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
        ReloadProfilesTable()
    End Sub

    ''' <summary>
    ''' The body is empty because the table handlers already apply every add and remove to
    ''' Entity.Profiles as it happens.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()

    End Sub

End Class
End Namespace
