' List sheet showing every user in the repository, sorted by name, in a table with edit, delete
' and view-dependencies buttons on each row and a single create button. The base sheet receives
' the column and button definitions through the overrides, while ReloadEntitiesTable refills the
' rows from the repository. The constructor fills the table once when the sheet is created.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.Table

Namespace Services.Management.Ui
  Friend Class UsersSheet : Inherits EntityListSheet(Of User)
    Friend Sub New()
      MyBase.New(Symbol.User, "[@ManagementService.Ui.UsersSheet.Title@]", ManagementService.EntityWindowManager)

      ' Fills the table right away, so the sheet opens showing the current users.
      ReloadEntitiesTable()
    End Sub

    Protected Overrides Function CreateTableColumns() As IEnumerable(Of TableColumn)
      ' The five text columns add up to 100 percent (25+20+15+20+20), and the three 20-pixel
      ' columns hold the buttons on each row.
      Return New TableColumn() {New TableColumn("[@ManagementService.Ui.UsersSheet.ListPage.UsersTable.NameColumn.Title@]", ComponentLength.FromPercentage(25), ControlHorizontalAlignment.Left, True),
                                New TableColumn("[@ManagementService.Ui.UsersSheet.ListPage.UsersTable.UserDirectoryIdentityProviderColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Left, True),
                                New TableColumn("[@ManagementService.Ui.UsersSheet.ListPage.UsersTable.TypeColumn.Title@]", ComponentLength.FromPercentage(15), ControlHorizontalAlignment.Left, True),
                                New TableColumn("[@ManagementService.Ui.UsersSheet.ListPage.UsersTable.EMailAddressColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Left, True),
                                New TableColumn("[@ManagementService.Ui.UsersSheet.ListPage.UsersTable.LanguageColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Left, True),
                                New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                                New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                                New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)}
    End Function

    Protected Overrides Function CreateButtons() As IEnumerable(Of Button)
      Dim lLsit_CreateButton As Button = Nothing
      Dim lListPage_Buttons As New List(Of Button)

      ' This is the only button, and its click opens the base class's create window.
      lLsit_CreateButton = New Button(Symbol.Create, "[@ManagementService.Ui.UsersSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.UsersSheet.ListPage.CreateButton.Tooltip@]") : lListPage_Buttons.Add(lLsit_CreateButton)

      AddHandler lLsit_CreateButton.Clicked, AddressOf ListPage_CreateButton_Clicked

      Return lListPage_Buttons
    End Function

    Protected Overrides Sub ReloadEntitiesTable()
      With ListPage_EntitiesTable.Rows
        .Clear()

        ' Queries all users afresh on each reload, ordered by name ascending.
        For Each lUser In (From qUser In RuntimeContext.Repository.QueryEntities(Of Persistency.Entities.User)()
                           Select qUser
                           Order By qUser.Name)
          ' Each row is tagged with its User, and the type is shown as the localized caption of
          ' its enum value.
          With .AddItem(New TableRow(lUser))
            With .Cells
              ' The directory column falls back from user directory to identity provider to "-": a
              ' user with no directory but a provider named Main shows Main, and one with neither
              ' shows "-".
              .AddItems(New TableTextCell(lUser.Name),
                        New TableTextCell(If(lUser.UserDirectory Is Nothing, If(lUser.IdentityProvider Is Nothing, "-", lUser.IdentityProvider.Name), lUser.UserDirectory.Name)),
                        New TableTextCell(Localization.LocalizationSupporter.GetEnumValueCaption(lUser.Type).GetLocalizedText()),
                        New TableTextCell(lUser.EMailAddress),
                        New TableTextCell(lUser.Language.Name),
                        New TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.UsersSheet.ListPage.UsersTable.EditButton.Tooltip@]"),
                        New TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.UsersSheet.ListPage.UsersTable.DeleteButton.Tooltip@]"),
                        New TableButtonCell("ViewDependencies", Symbol.Dependencies, "[@ManagementService.Ui.UsersSheet.ListPage.UsersTable.ViewDependenciesButton.Tooltip@]"))
            End With
          End With
        Next
      End With
    End Sub

    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      DisplayCreateEntityWindow()
    End Sub
  End Class
End Namespace
