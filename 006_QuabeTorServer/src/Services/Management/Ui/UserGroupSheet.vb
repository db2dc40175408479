' Edits a user group, meaning its name and its set of member users, on top of the generic
' EntitySheet base. The constructors pass the group, or Nothing, to the base and then call
' Initialize, and the sheet fills in the base's hooks for building the UI, loading the entity into
' fields and writing fields back. Membership changes go straight into Me.Entity.Users as soon as a
' remove or add is confirmed, and the users table is rebuilt after each change. The name, by
' contrast, reaches the entity only when WriteEntityFromUserInterface runs.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Data

Namespace Services.Management.Ui
Friend Class UserGroupSheet
  Inherits EntitySheet(Of Persistency.Entities.UserGroup)

#Region "Constructors"
  Friend Sub New(ByVal pUserGroup As Persistency.Entities.UserGroup)
    MyBase.New(Symbol.UserGroup, pUserGroup)

    ' Initialize is called only after the base constructor has stored the entity, so the
    ' overridden hooks can reach Me.Entity.
    Me.Initialize()
  End Sub
  Friend Sub New()
    ' Parameterless form for a sheet opened without an existing group; it forwards Nothing to the
    ' main constructor.
    Me.New(Nothing)
  End Sub
#End Region

#Region "Methods"
  Protected Overrides Sub InitializeUi()
    ' The base UI is set up first, then the General page with name field, users table and add
    ' button is appended.
    MyBase.InitializeUi()

    With Me.Pages.AddItem(New SheetPage("[@ManagementService.Ui.UserGroupSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
      .Add(Me.GeneralPage_NameField)
      With Me.GeneralPage_UsersTable
        ' Both columns have empty titles, so the header row is hidden and the table fills its
        ' group.
        .DisplayHeaderRow = False
        .Width = ComponentLength.FromPercentage(100)
        .Height = ComponentLength.FromPercentage(100)
      End With : .Add(Me.GeneralPage_UsersTable)
      AddHandler Me.GeneralPage_UsersTable.CellButtonClicked, AddressOf Me.GeneralPage_UsersTable_CellButtonClicked
      .Add(Me.GeneralPage_AddUserButton)
      AddHandler Me.GeneralPage_AddUserButton.Clicked, AddressOf Me.GeneralPage_AddUserButton_Clicked
    End With

  End Sub

  Friend Overrides Function GetWindowWidth() As ComponentLength
    Return ComponentLength.FromAbsolute(600)
  End Function
  Friend Overrides Function GetWindowHeight() As ComponentLength
    Return ComponentLength.FromAbsolute(500)
  End Function

  ''' <summary>
  ''' Clears and refills the table from Me.Entity.Users in name order. Each row is tagged with its
  ''' User so the remove handler can read the user's Id back.
  ''' </summary>
  Private Sub ReloadUsers()
    With Me.GeneralPage_UsersTable
      .Rows.Clear()

      For Each vUser As Persistency.Entities.User In From qUser In Me.Entity.Users
                                                     Order By qUser.Name
        With .Rows.AddItem(New Table.TableRow(vUser))
          .Cells.Add(New Table.TableTextCell(vUser.Name, False))
          .Cells.Add(New Table.TableButtonCell("Remove", Symbol.Remove, "[@ManagementService.Ui.UserGroupSheet.GeneralPage.UsersTable.RemoveButton.Tooltip@]"))
        End With
      Next
    End With
  End Sub

  Protected Overrides Sub LoadEntityIntoUserInterface()
    Me.GeneralPage_NameField.Text = Me.Entity.Name

    Me.ReloadUsers()
  End Sub
  Protected Overrides Sub WriteEntityFromUserInterface()
    ' Only the name is copied here, because user additions and removals were already applied to
    ' Me.Entity.Users when they were confirmed.
    Me.Entity.Name = Me.GeneralPage_NameField.Text
  End Sub

  Private Sub GeneralPage_UsersTable_CellButtonClicked(ByVal pSender As String,
                                                       ByVal pData As String)
    Select Case pSender
      Case "Remove"
        ' A confirmation dialog is shown for the row's user. The lambda runs when the dialog
        ' closes and removes nothing if the dialog was cancelled.
        Me.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyRemoveThisItemUiNotification, CType(Me.GeneralPage_UsersTable.GetRow(pData).Tag, Persistency.Entity), Nothing,
                                                                 Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                                   If Not pResult.HasBeenCancelled Then
                                                                     ' Users.Remove is given the user's Id, read again
                                                                     ' from the row identified by pData, rather than the
                                                                     ' User object.
                                                                     Me.Entity.Users.Remove(CType(Me.GeneralPage_UsersTable.GetRow(pData).Tag, Persistency.Entities.User).Id)

                                                                     Me.ReloadUsers()
                                                                   End If
                                                                 End Sub))
    End Select
  End Sub
  Private Sub GeneralPage_AddUserButton_Clicked(ByVal pSender As String)
    Me.Page.DisplayWindow(BrowserSheet.CreateUserBrowserWindow(Sub(pResult As Window.WindowResult)
                                                                 If Not pResult.HasBeenCancelled Then
                                                                   ' A user whose Id is already in the group is
                                                                   ' skipped, and in that case the table is not
                                                                   ' rebuilt.
                                                                   If Not Me.Entity.Users.Contains(CType(pResult.Tag, Persistency.Entities.User).Id) Then
                                                                     Me.Entity.Users.Add(CType(pResult.Tag, Persistency.Entities.User))

                                                                     Me.ReloadUsers()
                                                                   End If
                                                                 End If
                                                               End Sub))
  End Sub
#End Region

#Region "GeneralPage"
  Private _GeneralPage_NameField As New TextField("[@ManagementService.Ui.UserGroupSheet.GeneralPage.NameField.Title@]")
  Private ReadOnly Property GeneralPage_NameField As TextField
    Get
      Return Me._GeneralPage_NameField
    End Get
  End Property

  ''' <summary>
  ''' One flexible name column plus a 20-pixel column for the remove button.
  ''' </summary>
  Private _GeneralPage_UsersTable As New Table(New Table.TableColumn() {New Table.TableColumn(String.Empty, ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left),
                                                                       New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})
  Private ReadOnly Property GeneralPage_UsersTable As Table
    Get
      Return Me._GeneralPage_UsersTable
    End Get
  End Property
  Private _GeneralPage_AddUserButton As New Button(Symbol.Add, "[@ManagementService.Ui.UserGroupSheet.GeneralPage.AddUserButton.Caption@]", "[@ManagementService.Ui.UserGroupSheet.GeneralPage.AddUserButton.Tooltip@]")
  Private ReadOnly Property GeneralPage_AddUserButton As Button
    Get
      Return Me._GeneralPage_AddUserButton
    End Get
  End Property
#End Region
End Class
End Namespace
