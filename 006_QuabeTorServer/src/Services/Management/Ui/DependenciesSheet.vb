Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  ''' <summary>
  ''' Lists the root entities that reference one root entity (its dependents), with their kind
  ''' and name, so a user sees what a deletion would touch. Read only; the header button closes.
  ''' </summary>
  Friend Class DependenciesSheet
    Inherits WindowSheet

    Private ReadOnly ListPage_DependenciesTable As Table
    Private ReadOnly Property Entity As RootEntity

    Friend Sub New(pEntity As RootEntity)
      MyBase.New(Symbol.Dependencies, "[@ManagementService.Ui.DependenciesSheet.Title@]")
      Me.Entity = pEntity

      ListPage_DependenciesTable = New Table(
      {
        New Table.TableColumn("[@ManagementService.Ui.DependenciesSheet.ListPage.DependenciesTable.TypeColumn.Title@]", ComponentLength.FromPercentage(40), ControlHorizontalAlignment.Left),
        New Table.TableColumn("[@ManagementService.Ui.DependenciesSheet.ListPage.DependenciesTable.NameColumn.Title@]", ComponentLength.FromPercentage(60), ControlHorizontalAlignment.Left)
      })

      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.DependenciesSheet.ListPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(Me.ListPage_DependenciesTable)
      End With
      Me.SelectedPage = Me.Pages.First

      Me.HeaderButtons.Add(New Button(Symbol.Okay, "[@ManagementService.Ui.DependenciesSheet.HeaderButton.Close.Tooltip@]"))
      Me.HeaderButtons.Last.Key = "Close"
      AddHandler Me.HeaderButtonClicked, Sub() Me.Window.Close(New Window.WindowResult(Me.Window, Nothing, Nothing, False, False))

      ReloadDependenciesTable()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(500)
    End Function

    Private Sub ReloadDependenciesTable()
      With Me.ListPage_DependenciesTable.Rows
        .Clear()
        If Me.Entity Is Nothing Then Return
        For Each vEntity As Entity In RuntimeContext.Repository.GetReferencingRootEntities(Me.Entity)
          Dim vTypeName As String = Localization.LocalizationSupporter.GetEntityTypeSingularName(vEntity.GetType).GetLocalizedText
          Dim vName As String = If(TypeOf vEntity Is IHaveAName, DirectCast(vEntity, IHaveAName).Name, vEntity.ToString)
          .AddItem(New Table.TableRow(vEntity)).Cells.AddItems(
            New Table.TableTextCell(vTypeName, False),
            New Table.TableTextCell(vName, False))
        Next
      End With
    End Sub

  End Class

End Namespace
