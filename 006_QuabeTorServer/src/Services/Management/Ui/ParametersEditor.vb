' Table-based editor for a list of parameters: assigning Parameters redraws the table, and the
' edit, delete and create actions change that list in place, then redraw it and raise
' ContentChanged. Each row is tagged with its Parameter, which the button handler reads back by
' row id. Edit and create both open an entity window whose close callback, ParameterWindow_Closed,
' adds the entity only when it is new.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Ui.Table
Imports QuabeTor.Server.Ui.Window

Namespace Services.Management.Ui
  Friend Class ParametersEditor : Inherits SizableControl
    ''' <summary>
    ''' Raised after a delete, or after an edit or create window closes with changes, once the list
    ''' and the table have been updated.
    ''' </summary>
    Friend Event ContentChanged()

    Private m_Parameters As EntityList(Of Parameter)

    Private ReadOnly _ParametersTable As Table
    Protected ReadOnly Property CreateButton As Button
    Friend Sub New()
      m_Parameters = Nothing

      ' The name and default-values columns split the width 35/65, and the two 20-pixel columns
      ' hold each row's edit and delete buttons.
      _ParametersTable = New Table(New TableColumn("[@ManagementService.Ui.ParametersEditor.ParametersTable.NameColumn.Title@]", ComponentLength.FromPercentage(35), ControlHorizontalAlignment.Left),
                                   New TableColumn("[@ManagementService.Ui.ParametersEditor.ParametersTable.DefaultValuesColumn.Title@]", ComponentLength.FromPercentage(65), ControlHorizontalAlignment.Left),
                                   New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                                   New TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center))
      CreateButton = New Button(Symbol.Create, "[@ManagementService.Ui.ParametersEditor.CreateButton.Caption@]", "[@ManagementService.Ui.ParametersEditor.CreateButton.Tooltip@]")

      ChildComponents.AddItems(ParametersTable, CreateButton)

      With ParametersTable
        .Width = ComponentLength.FromPercentage(100)
        .Height = ComponentLength.FromPercentage(100)
      End With

      AddHandler ParametersTable.CellButtonClicked, AddressOf ParametersTable_CellButtonClicked

      AddHandler CreateButton.Clicked, AddressOf CreateButton_Clicked
    End Sub

    Private ReadOnly Property ParametersTable As Table
      Get
        Return _ParametersTable
      End Get
    End Property

    Friend Property Parameters As EntityList(Of Parameter)
      Get
        Return m_Parameters
      End Get
      Set(pValue As EntityList(Of Parameter))
        m_Parameters = pValue

        ' Redraws at once, so assigning Nothing leaves an empty table.
        ReloadParametersTable()
      End Set
    End Property

    ''' <summary>
    ''' The table and the create button are stacked vertically 10 apart, aligned to the top left.
    ''' </summary>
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
    ''' Rebuilds every row from Parameters, and lDefaultValues is cleared for each parameter so
    ''' values never carry over between rows. Default values are rendered as code joined by
    ''' "&lt;br&gt;": two expressions rendering as 1 and 2 give "1&lt;br&gt;2", one per line.
    ''' </summary>
    Private Sub ReloadParametersTable()
      Dim lDefaultValues As New List(Of String)

      With ParametersTable.Rows
        .Clear()

        If (Parameters IsNot Nothing) Then
          For Each lParameter In Parameters
            lDefaultValues.Clear()
            For Each lExpression In lParameter.DefaultValues
              lDefaultValues.Add(lExpression.ToCode())
            Next

            ' The row tag is the Parameter itself, which the click handler later fetches by row
            ' id.
            With .AddItem(New TableRow(lParameter))
              With .Cells
                .AddItems(New TableTextCell(lParameter.Name),
                          New TableTextCell(String.Join("<br>", lDefaultValues)),
                          New TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.ParametersEditor.ParametersTable.EditButton.Tooltip@]"),
                          New TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.ParametersEditor.ParametersTable.DeleteButton.Tooltip@]"))
              End With
            End With
          Next
        End If
      End With
    End Sub

    Private Sub ParametersTable_CellButtonClicked(pSender As String, pData As String)
      ' pSender is the button id given to TableButtonCell in ReloadParametersTable, so these
      ' strings must match.
      Select Case pSender
        Case "Edit"
          Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(CType(ParametersTable.GetRow(pData).Tag, Persistency.Entity), AddressOf ParameterWindow_Closed))

        Case "Delete"
          ' The dialog carries the row's parameter and hands it back as pResult.Entity, and
          ' nothing changes if the user cancels.
          Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(), ParametersTable.GetRow(pData).Tag,
                                                                Nothing,
                                                                Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                                  If (Not pResult.HasBeenCancelled) Then
                                                                    Parameters.Remove(pResult.Entity)

                                                                    ' Reload UI
                                                                    ReloadParametersTable()

                                                                    RaiseEvent ContentChanged()
                                                                  End If
                                                                End Sub))
      End Select
    End Sub

    Private Sub CreateButton_Clicked(pSender As String)
      ' Opens a window for a new Parameter, sharing the close handler with editing.
      Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(Parameter), AddressOf ParameterWindow_Closed))
    End Sub

    Private Sub ParameterWindow_Closed(pResult As WindowResult)
      ' A window closed without changes leaves the list and the table as they were.
      If (pResult.HasDataBeenChanged) Then
        ' An edited parameter is already in the list, so only a newly created one is added, which
        ' avoids a duplicate row.
        If (Not Parameters.Contains(pResult.Entity)) Then
          Parameters.Add(pResult.Entity)
        End If

        ' Reload UI
        ReloadParametersTable()

        RaiseEvent ContentChanged()
      End If
    End Sub
  End Class
End Namespace
