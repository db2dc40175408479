' Shows one task the user is authorized for as a tile. The tile has a header with a task symbol
' and a label showing the bold name above the description, and a button row whose single button
' opens the execution request sheet in a window. The child components are reached by fixed
' positions, so the accessor properties depend on the order in which the constructor adds them.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Ui

Namespace Services.Hub.Ui
  Friend Class TaskTile
    Inherits Control

    ' ===== CONTROLS

    Private ReadOnly Property HeaderContainer As Container
      Get
        Return ChildComponents(0).CastAs(Of Container)
      End Get
    End Property
    Private ReadOnly Property HeaderContainer_Symbol As Symbol
      Get
        Return HeaderContainer.Components(0).CastAs(Of Symbol)
      End Get
    End Property
    Private ReadOnly Property HeaderContainer_NameAndDescriptionLabel As Label
      Get
        Return HeaderContainer.Components(1).CastAs(Of Label)
      End Get
    End Property

    Private ReadOnly Property ButtonRow As ButtonRow
      Get
        Return ChildComponents(1).CastAs(Of ButtonRow)
      End Get
    End Property
    Private ReadOnly Property ButtonRow_RequestExecution As Button
      Get
        Return ButtonRow.Buttons(0)
      End Get
    End Property

    Private Sub RequestExecution()
      ' Loads the task again from the repository by the authorization's task id when the button is
      ' clicked, so the sheet receives the entity as the repository returns it at that moment.
      Page.DisplayWindow(
        New Window(
          New ExecuteTaskRequestSheet(Runtime.RuntimeContext.Repository.QueryEntity(Of Task)(Authorization.Task.Id))
          )
        )
    End Sub

    ' ===== COMPOSITE LAYOUT

    Protected Overrides Function GetBoxCssClassName() As String
      Return "HubService_TaskTile"
    End Function
    Friend Overrides Function GetBoxWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(750)
    End Function
    Friend Overrides Function GetBoxHeight() As ComponentLength
      Return ComponentLength.FromAutomatic
    End Function
    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      Return ControlStackDirection.Vertical
    End Function
    Protected Overrides Function GetBoxStackSpacing() As Double
      Return 10
    End Function

    ' ===== CONSTRUCTION

    Private _Authorization As EffectiveTaskAuthorization = Nothing

    Friend Sub New(pAuthorization As EffectiveTaskAuthorization)
      ' Index 0 becomes the header container and index 1 the button row, matching HeaderContainer
      ' and ButtonRow.
      ChildComponents.AddItems(
        New Container(ComponentLength.FromPercentage(100), ComponentLength.FromAutomatic, ControlStackDirection.Horizontal, 10, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top),
        New ButtonRow
        )

      With HeaderContainer.Components
        ' Header index 0 holds the symbol and index 1 the label, as the accessors above expect.
        .Add(Symbol.Task)
        .Add(New Label)
      End With
      With HeaderContainer_NameAndDescriptionLabel
        .WrapText = True
        .CustomCssClassName = "HubService_TaskTile_HeaderContainer_NameAndDescriptionLabel"
      End With

      With ButtonRow.Buttons
        .Add(New Button(Symbol.Task, "[@HubService.Ui.TaskTile.RequestExecutionButton.Caption@]", "[@HubService.Ui.TaskTile.RequestExecutionButton.Tooltip@]"))
      End With
      AddHandler ButtonRow_RequestExecution.Clicked, AddressOf RequestExecution

      ' Only line-feed characters become line breaks, so a description with CR LF keeps its
      ' carriage returns before each break.
      HeaderContainer_NameAndDescriptionLabel.Text = "<b>" + pAuthorization.Task.Name + "</b><br>" + pAuthorization.Task.Description.Replace(Chr(10), "<br>")

      ' Stored last, because it is first read when the button is clicked, which happens after
      ' construction.
      _Authorization = pAuthorization
    End Sub

    ' ===== PRIVATE CONTROLS & CONVENIENCE PROPERTIES

    Private ReadOnly Property Authorization As EffectiveTaskAuthorization
      Get
        Return _Authorization
      End Get
    End Property
  End Class

End Namespace
