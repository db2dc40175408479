' Lists every ReportAuthorization whose Report property equals the report given to the
' constructor, one table row each. Each row shows the user container's type, its name, and its
' localized permissions. Per-row Edit and Delete buttons and a Create button open or remove
' entities through the management service. Every path refreshes the table via
' ReloadReportAuthorizationsTable, which rebuilds all rows from the repository. The report is
' passed to each editor window it opens, and a header button closes the window.
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class ReportAuthorizationsSheet

    Inherits WindowSheet

#Region "Components"

    Private ReadOnly Property ListPage_ReportAuthorizationsTable As Table

    Private ReadOnly ListPage_CreateButton As Button

#End Region

#Region "Properties"

    ''' <summary>
    ''' Serves as the repository filter for the listed rows and is handed to every editor window
    ''' opened from this sheet.
    ''' </summary>
    Private ReadOnly Property Report As Report = Nothing

#End Region

#Region "Constructors"

    Friend Sub New(pReport As Report)

      MyBase.New(Symbol.Authorization, "[@ManagementService.Ui.ReportAuthorizationsSheet.Title@]")

      ' Three text columns share the width 30/30/40 percent, followed by two fixed 20-unit columns
      ' for the Edit and Delete buttons. Cells added per row must follow this order.
      _ListPage_ReportAuthorizationsTable = New Table(New Table.TableColumn() {
                                                      New Table.TableColumn("[@ManagementService.Ui.ReportAuthorizationsSheet.ListPage.ReportAuthorizationsTable.TypeColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left),
                                                      New Table.TableColumn("[@ManagementService.Ui.ReportAuthorizationsSheet.ListPage.ReportAuthorizationsTable.NameColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left),
                                                      New Table.TableColumn("[@ManagementService.Ui.ReportAuthorizationsSheet.ListPage.ReportAuthorizationsTable.PermissionsColumn.Title@]", ComponentLength.FromPercentage(40), ControlHorizontalAlignment.Left),
                                                      New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                                                      New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)
                                                      })
      ListPage_CreateButton = New Button(Symbol.Create, "[@ManagementService.Ui.ReportAuthorizationsSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.ReportAuthorizationsSheet.ListPage.CreateButton.Tooltip@]")
      _Report = pReport

#Region "ListPage"

      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ReportAuthorizationsSheet.ListPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group).Components
        .Add(ListPage_ReportAuthorizationsTable)
        AddHandler ListPage_ReportAuthorizationsTable.CellButtonClicked, AddressOf ListPage_ReportAuthorizationsTable_CellButtonClicked

        .Add(ListPage_CreateButton)
        AddHandler ListPage_CreateButton.Clicked, AddressOf ListPage_CreateButton_Clicked
      End With

#End Region

      SelectedPage = Pages.First
      HeaderButtons.Add(New Button(Symbol.Okay, "[@ManagementService.Ui.ReportAuthorizationsSheet.HeaderButton.Close.Tooltip@]"))
      HeaderButtons.Last.Key = "Close"
      ' The handler ignores which header button was pressed; the only header button added is
      ' Close, which closes the window with a plain result.
      AddHandler HeaderButtonClicked, Sub() Window.Close(New Window.WindowResult(Window))

      ' The table is filled once during construction and afterwards only through the reload
      ' callbacks.
      ReloadReportAuthorizationsTable()

    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength

      Return ComponentLength.FromAbsolute(800)

    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength

      Return ComponentLength.FromAbsolute(600)

    End Function

#End Region

    Private Sub ReloadReportAuthorizationsTable()

      ' Rebuilds all rows from scratch; clearing first keeps a reload from duplicating rows.
      Dim permissions As List(Of String) = Nothing

      With ListPage_ReportAuthorizationsTable.Rows
        .Clear()

        ' Rows are sorted by the user container's display name. The Select is an identity
        ' projection and does not change the sequence.
        For Each authorization As ReportAuthorization In RuntimeContext.Repository.QueryEntities(Of ReportAuthorization)(New EntityPropertyQueryCondition("Report", EntityPropertyQueryOperator.Equals, Report)).Select(Function(qReportAuthorization) qReportAuthorization).OrderBy(Function(qReportAuthorization) qReportAuthorization.UserContainer.GetName)
          ' A fresh list per authorization keeps one row's permissions from leaking into the next.
          permissions = New List(Of String)

          ' Permissions are ordered by their enum value, not by caption. For example, values
          ' stored as 2, 0 become 0, 2 before they are localized and joined with ", ".
          For Each permission As ReportAuthorization.ReportPermission In authorization.CastAs(Of ReportAuthorization).Permissions.Select(Function(qPermission) qPermission).OrderBy(Function(qPermission) qPermission)
            permissions.Add(LocalizationSupporter.GetEnumValueCaption(permission).GetLocalizedText)
          Next

          ' The row's tag is the authorization itself, which the Edit handler reads back. The
          ' button keys "Edit" and "Delete" arrive as pSender in the click handler.
          .AddItem(New Table.TableRow(authorization)).Cells.AddItems(
          New Table.TableTextCell(LocalizationSupporter.GetEntityTypeSingularName(authorization.UserContainer.GetType).GetLocalizedText, False),
          New Table.TableTextCell(authorization.UserContainer.GetName, False),
          New Table.TableTextCell(String.Join(", ", permissions), False),
          New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.ReportAuthorizationsSheet.ListPage.ReportAuthorizationsTable.EditButton.Tooltip@]"),
          New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.ReportAuthorizationsSheet.ListPage.ReportAuthorizationsTable.DeleteButton.Tooltip@]"))
        Next
      End With

    End Sub

    ''' <summary>
    ''' pSender is the clicked button's key. pData identifies the row: it is used as the row key for
    ''' Edit and parsed as a Guid for Delete, so it must be the authorization's Guid text.
    ''' </summary>
    Private Sub ListPage_ReportAuthorizationsTable_CellButtonClicked(pSender As String, pData As String)

      Select Case pSender
        Case "Edit"
          ' Edit reloads the table unless the editor was cancelled, even if nothing changed.
          Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(CType(ListPage_ReportAuthorizationsTable.GetRow(pData).Tag, Entity), Sub(pResult)
                                                                                                                                                     If Not pResult.HasBeenCancelled Then ReloadReportAuthorizationsTable()
                                                                                                                                                   End Sub, Report))
        Case "Delete"
          ' The entity is fetched again by id rather than taken from the row tag. The table is
          ' reloaded through the callback handed to DeleteEntity.
          UiSupporter.DeleteEntity(RuntimeContext.Repository.QueryEntity(Of ReportAuthorization)(New Guid(pData)), AddressOf ReloadReportAuthorizationsTable)
      End Select

    End Sub

    Private Sub ListPage_CreateButton_Clicked(pSender As String)

      ' Unlike Edit, Create reloads only when the window reports changed data. The sheet's Report
      ' is passed along with the new entity type.
      Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(ReportAuthorization), Sub(pResult)
                                                                                                            If pResult.HasDataBeenChanged Then ReloadReportAuthorizationsTable()
                                                                                                          End Sub, Report))

    End Sub

  End Class
End Namespace
