' Lists every calendar in a table sorted by name, with per-row buttons to edit, delete or show
' dependencies and a button to create a new calendar. The constructor builds the page, wires the
' cell-button, create-button and Close header-button events, then fills the table. Every action
' here that can change data ends in ReloadCalendarsTable, which rebuilds all rows from the
' repository instead of patching the affected one.
Imports System.Drawing
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class CalendarsSheet
    Inherits WindowSheet

#Region "List Page"

    ''' <summary>
    ''' The name column takes the full percentage width, while three fixed 20-unit columns hold the
    ''' Edit, Delete and ViewDependencies buttons added to each row.
    ''' </summary>
    Private ReadOnly ListPage_CalendarsTable As Table =
        New Table(New Table.TableColumn() {
        New Table.TableColumn("[@ManagementService.Ui.CalendarsSheet.ListPage.CalendarsTable.NameColumn.Title@]", ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left),
        New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
        New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
        New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})
    Private ReadOnly ListPage_CreateButton As Button = New Button(Symbol.Create, "[@ManagementService.Ui.CalendarsSheet.ListPage.CreateButton.Caption@]", "[@ManagementService.Ui.CalendarsSheet.ListPage.CreateButton.Tooltip@]")

#End Region

    Friend Sub New()
      MyBase.New(Symbol.Calendar, "[@ManagementService.Ui.CalendarsSheet.Title@]")

      With Me.Pages.AddItem(New Sheet.SheetPage("List")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(Me.ListPage_CalendarsTable)
        AddHandler Me.ListPage_CalendarsTable.CellButtonClicked, AddressOf Me.ListPage_CalendarsTable_CellButtonClicked
        .Add(Me.ListPage_CreateButton)
        AddHandler Me.ListPage_CreateButton.Clicked, AddressOf Me.ListPage_CreateButton_Clicked
      End With

      Me.SelectedPage = Me.Pages.First

      ' The Key set on the next line is the value CalendarsSheet_HeaderButtonClicked matches, so
      ' the two must stay in step.
      Me.HeaderButtons.Add(New Button(Symbol.Okay, "[@ManagementService.Ui.CalendarsSheet.HeaderButton.Close.Tooltip@]"))
      Me.HeaderButtons.Last.Key = "Close"
      AddHandler Me.HeaderButtonClicked, AddressOf Me.CalendarsSheet_HeaderButtonClicked

      Me.ReloadCalendarsTable()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(500)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(375)
    End Function

    ''' <summary>
    ''' Rows are cleared first so repeated reloads never duplicate entries; the query passes an
    ''' empty component array and the results are ordered by Name. Each row is built around the
    ''' calendar itself, which Edit later reads back from the row's Tag.
    ''' </summary>
    Private Sub ReloadCalendarsTable()
      Dim vSelectedKey = String.Empty

      With Me.ListPage_CalendarsTable.Rows
        .Clear()

        For Each vCalendar In RuntimeContext.Repository.QueryEntities(Of Calendar)(New Persistency.Querying.EntityQueryComponent() {}).
            Select(Function(qCalendar) qCalendar).OrderBy(Function(qCalendar) qCalendar.Name)
          With .AddItem(New Table.TableRow(vCalendar))
            .Cells.AddItems(New Table.TableCell() {
                            New Table.TableTextCell(vCalendar.Name, False),
                            New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.CalendarsSheet.ListPage.CalendarsTable.EditButton.Tooltip@]"),
                            New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.CalendarsSheet.ListPage.CalendarsTable.DeleteButton.Tooltip@]"),
                            New Table.TableButtonCell("ViewDependencies", Symbol.Dependencies, "[@ManagementService.Ui.CalendarsSheet.ListPage.CalendarsTable.ViewDependenciesButton.Tooltip@]")})
          End With
        Next
      End With
    End Sub

    Private Sub CalendarsSheet_HeaderButtonClicked(pSender As String)
      Select Case pSender
        Case "Close"
          Me.Window.Close(New Window.WindowResult(Me.Window))
      End Select
    End Sub

    ''' <summary>
    ''' pSender is the key given to the clicked TableButtonCell in ReloadCalendarsTable, and pData
    ''' identifies the row. Edit takes the calendar from that row's Tag, while Delete and
    ''' ViewDependencies parse pData as a Guid and query the repository again, so pData must be the
    ''' calendar's id in Guid form.
    ''' </summary>
    Private Sub ListPage_CalendarsTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "Edit"
          Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(DirectCast(Me.ListPage_CalendarsTable.GetRow(pData).Tag, Entity),
            Sub(pResult As Window.WindowResult)
              ' The table is rebuilt only when the closed window reports changed data.
              If pResult.HasDataBeenChanged Then
                Me.ReloadCalendarsTable()
              End If
            End Sub))

        Case "Delete"
          ' The reload is handed over as a callback, so DeleteEntity decides when, or whether, the
          ' table refreshes.
          UiSupporter.DeleteEntity(RuntimeContext.Repository.QueryEntity(Of Calendar)(New Guid(pData)), AddressOf Me.ReloadCalendarsTable)

        Case "ViewDependencies"
          Me.Page.DisplayWindow(New Window(New DependenciesSheet(RuntimeContext.Repository.QueryEntity(Of Calendar)(New Guid(pData)))))

      End Select
    End Sub

    Private Sub ListPage_CreateButton_Clicked(pSender As String)
      ' A parameterless CalendarSheet is opened for a new calendar, and the same changed-data
      ' check as Edit governs the reload.
      Me.Page.DisplayWindow(New Window(New CalendarSheet,
        Sub(pResult As Window.WindowResult)
          If pResult.HasDataBeenChanged Then
            Me.ReloadCalendarsTable()
          End If
        End Sub))
    End Sub

  End Class

End Namespace
