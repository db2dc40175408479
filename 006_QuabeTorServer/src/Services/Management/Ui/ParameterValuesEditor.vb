' Shows a list of parameter values as a table, one row per value: the parameter name, its value
' expressions, and Edit and Delete buttons, with a Create button beneath. The editor works
' directly on the EntityList it is given, so adds and removes change the caller's list. Edit and
' Create open entity windows through ManagementService.EntityWindowManager and pass
' AvailableParameters as an extra argument. These windows match ParameterValueSheet's constructor,
' which takes the parameter list. Every change to the list, and setting ParameterValues itself,
' rebuilds the table from scratch.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Namespace Services.Management.Ui
  Friend Class ParameterValuesEditor : Inherits SizableControl
#Region "Control Definitions"
    ''' <summary>
    ''' Four columns: name takes 35% and values 65% of the width, and the last two are fixed 20-unit
    ''' columns for the Edit and Delete button cells.
    ''' </summary>
    Private ReadOnly Property ParameterValuesTable As New Table(New Table.TableColumn() {New Table.TableColumn("[@ManagementService.Ui.ParameterValuesEditor.ParameterValuesTable.ParameterNameColumn.Title@]", ComponentLength.FromPercentage(35.0R), ControlHorizontalAlignment.Left), _
                                                                                        New Table.TableColumn("[@ManagementService.Ui.ParameterValuesEditor.ParameterValuesTable.ValuesColumn.Title@]", ComponentLength.FromPercentage(65.0R), ControlHorizontalAlignment.Left), _
                                                                                        New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20.0R), ControlHorizontalAlignment.Center), _
                                                                                        New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20.0R), ControlHorizontalAlignment.Center)})
    Protected ReadOnly Property CreateButton As New Button(Symbol.Create, "[@ManagementService.Ui.ParameterValuesEditor.CreateButton.Caption@]", "[@ManagementService.Ui.ParameterValuesEditor.CreateButton.Tooltip@]")
#End Region

#Region "Properties"
    Private m_ParameterValues As EntityList(Of ParameterValue) = Nothing
    ''' <summary>
    ''' Assigning a list immediately rebuilds the table, so callers need no separate refresh call.
    ''' </summary>
    Friend Property ParameterValues As EntityList(Of ParameterValue)
      Get
        Return Me.m_ParameterValues
      End Get
      Set(value As EntityList(Of ParameterValue))
        Me.m_ParameterValues = value
        Me.ReloadParameterValuesTable()
      End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to every window opened from here, so new and edited values choose from the
    ''' same parameters.
    ''' </summary>
    Friend Property AvailableParameters As IEnumerable(Of Parameter) = New Parameter() {}
#End Region

#Region "Constructors"
    Friend Sub New()
      'NOTE/DESIGN: Do all the layout stuff here since we need the size properties of this control to determine the contained childs' ones and the control's ones in RefreshUserInterface() will overwrite them because of the invokation of SetSize(). A way to avoid overwriting the size could be to just update the bounds when a change in size has actually been detected in SetSize() (can't be better implemented atm)...
      MyBase.ChildComponents.AddItems(Me.ParameterValuesTable,
                                      Me.CreateButton)

      ' The table fills the control's box; the Create button is stacked as a separate child.
      With Me.ParameterValuesTable
        .Width = ComponentLength.FromPercentage(100.0R)
        .Height = ComponentLength.FromPercentage(100.0R)
      End With

      AddHandler Me.ParameterValuesTable.CellButtonClicked, AddressOf Me.ParameterValuesTable_CellButtonClicked
      AddHandler Me.CreateButton.Clicked, AddressOf Me.CreateButton_Clicked
    End Sub
#End Region

#Region "User Interface Construction"
    ''' <summary>
    ''' Children are stacked vertically, 10 units apart and aligned top-left.
    ''' </summary>
    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function

    Protected Overrides Function GetBoxStackSpacing() As Double
      Return 10.0R
    End Function

    Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
      Return ControlHorizontalAlignment.Left
    End Function

    Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
      Return ControlVerticalAlignment.Top
    End Function
#End Region

#Region "Data Loading/Writing"
    ''' <summary>
    ''' Rebuilds every row from the current list. Each row's Tag is the ParameterValue itself, which
    ''' the button handlers read back through GetRow.
    ''' </summary>
    Private Sub ReloadParameterValuesTable()
      ' The same list is reused for each entity and cleared at the start of each loop pass.
      Dim lWrittenValues As New List(Of String)()
      With Me.ParameterValuesTable.Rows
        .Clear()

        ' With no list assigned, the table is simply left empty.
        If Me.ParameterValues IsNot Nothing Then
          For Each lParameterValue As ParameterValue In Me.ParameterValues
            lWrittenValues.Clear()
            For Each lValue As Expression In lParameterValue.Values
              lWrittenValues.Add(lValue.ToCode())
            Next
            ' Values are rendered with ToCode and joined with "<br>", so two values a and b show
            ' as "a<br>b", one per line. The button cells are named "Edit" and "Delete", which are
            ' the names the click handler switches on.
            .AddItem(New Table.TableRow(lParameterValue)).Cells.AddItems(New Table.TableCell() {New Table.TableTextCell(lParameterValue.ParameterName),
                                                                                                New Table.TableTextCell(String.Join("<br>", lWrittenValues)),
                                                                                                New Table.TableButtonCell("Edit",
                                                                                                                          Symbol.Edit,
                                                                                                                          "[@ManagementService.Ui.ParameterValuesEditor.ParameterValuesTable.EditButton.Tooltip@]"),
                                                                                                New Table.TableButtonCell("Delete",
                                                                                                                          Symbol.Delete,
                                                                                                                          "[@ManagementService.Ui.ParameterValuesEditor.ParameterValuesTable.DeleteButton.Tooltip@]")})
          Next
        End If
      End With
    End Sub
#End Region

#Region "User Interface Interaction"
    ''' <summary>
    ''' pSender is the clicked button cell's name, and pData identifies the row passed to GetRow.
    ''' </summary>
    Private Sub ParameterValuesTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "Edit"
          ' Opens a window on the existing entity from the row's tag. The shared close handler
          ' refreshes the table afterwards.
          MyBase.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(CType(Me.ParameterValuesTable.GetRow(pData).Tag, Persistency.Entity), AddressOf Me.ParameterWindow_Closed, New Object() {Me.AvailableParameters}))
        Case "Delete"
          ' The dialog carries the row's entity, and the callback removes pResult.Entity only when
          ' the user did not cancel.
          MyBase.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(), Me.ParameterValuesTable.GetRow(pData).Tag, Nothing, Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                                                                                                                                                                         If (pResult.HasBeenCancelled = False) Then
                                                                                                                                                                                                           Me.ParameterValues.Remove(pResult.Entity)
                                                                                                                                                                                                           Me.ReloadParameterValuesTable()
                                                                                                                                                                                                         End If
                                                                                                                                                                                                       End Sub))
      End Select
    End Sub

    Private Sub CreateButton_Clicked(pSender As String)
      ' Opens a window for a new ParameterValue. The entity is added to the list only in
      ' ParameterWindow_Closed, and only if data was changed.
      MyBase.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(ParameterValue), AddressOf Me.ParameterWindow_Closed, New Object() {Me.AvailableParameters}))
    End Sub

    ''' <summary>
    ''' Shared by Create and Edit. The Contains check tells a new entity from an edited one, so an
    ''' edited value is not added twice. The table is reloaded in both cases to show the changed
    ''' text.
    ''' </summary>
    Private Sub ParameterWindow_Closed(pResult As Window.WindowResult)
      If pResult.HasDataBeenChanged = True Then
        If Me.ParameterValues.Contains(pResult.Entity) = False Then
          Me.ParameterValues.Add(pResult.Entity)
        End If
        Me.ReloadParameterValuesTable()
      End If
    End Sub
#End Region

  End Class
End Namespace
