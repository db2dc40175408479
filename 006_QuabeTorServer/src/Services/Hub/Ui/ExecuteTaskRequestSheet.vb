' Builds a window that asks the user to confirm running one task and collects values for its
' parameters. The constructor stores the task and then builds the UI, which reads it: a read-only
' field with the task name and, when the task has parameters, a scrolling list with one input
' container per parameter, ordered by display index. Clicking Okay turns those containers back
' into an execution request, which it finds by their position in the page, then persists the
' request and closes the window. Cancel only closes the window.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Hub.Ui
  Friend Class ExecuteTaskRequestSheet
    Inherits WindowSheet

    ' ===== GENERAL PAGE

    Private Sub InitializeUi()
      ' Counts the parameters left visible; if this stays zero, the whole parameters group is
      ' hidden further down.
      Dim vParametersCount As Integer = 0

      With Pages.AddItem(New Sheet.SheetPage("[@HubService.Ui.ExecuteTaskRequestSheet.GeneralPage.Title@]")).Components

        With .AddItem(New Group("[@HubService.Ui.ExecuteTaskRequestSheet.GeneralPage.GeneralDataGroup.Title@]")).CastAs(Of Group)

          ' With parameters, the general group gets a fixed height so the parameters group below
          ' can take the remaining space; without parameters, it fills the page.
          If Task.Parameters.Count > 0 Then
            .Height = ComponentLength.FromAbsolute(100)
          Else
            .Height = ComponentLength.FromPercentage(100)
          End If

          With .Components
            With GeneralPage_GeneralDataGroup_TaskField
              .IsReadOnly = True
              .Text = Task.Name
            End With
            .Add(GeneralPage_GeneralDataGroup_TaskField)
          End With

        End With ' General

        If Task.Parameters.Count > 0 Then
          With .AddItem(New Group("[@HubService.Ui.ExecuteTaskRequestSheet.GeneralPage.ParametersGroup.Title@]")).CastAs(Of Group)
            .Height = ComponentLength.FromPercentage(100)

            With .Components.AddItem(New Container(ComponentLength.FromPercentage(100),
                                                   ComponentLength.FromPercentage(100),
                                                   ControlStackDirection.Vertical,
                                                   10,
                                                   ControlHorizontalAlignment.Left,
                                                   ControlVerticalAlignment.Top)).CastAs(Of Container)
              .CustomCssStyleProperties.Add(Web.CssStylePaddingRightProperty.FromPixels(20))
              .VerticalScrollingType = ControlScrollingType.Always

              With .Components
                ' Sorting only changes the order in which containers are added, and the Okay
                ' handler later reads the containers back by that same position.
                For Each vParameter In From qParameter In Task.Parameters Order By qParameter.InputFieldSpecification.DisplayIndex
                  ' Compares exact runtime types, so a specification of any other type adds no
                  ' container.
                  Select Case vParameter.InputFieldSpecification.GetType
                    Case GetType(TextParameterInputFieldSpecification)
                      .Add(New TextParameterInputFieldContainer(vParameter))
                    Case GetType(DateTimeParameterInputFieldSpecification)
                      .Add(New DateTimeParameterInputFieldContainer(vParameter))
                    Case GetType(DropDownParameterInputFieldSpecification)
                      .Add(New DropDownParameterInputFieldContainer(vParameter))
                    Case GetType(BrowserParameterInputFieldSpecification)
                      .Add(New BrowserParameterInputFieldContainer(vParameter))
                  End Select
                  ' Relies on one of the cases above having just added a container, so that Last
                  ' is that container. Hidden parameters still get a container, so they are still
                  ' walked on Okay.
                  .Last.Visible = Not vParameter.InputFieldSpecification.Hidden
                  If Not vParameter.InputFieldSpecification.Hidden Then vParametersCount += 1
                Next
              End With
            End With

            If vParametersCount = 0 Then .Visible = False

          End With
        End If

      End With

      SelectedPage = Pages.First

      HeaderButtons.Add(New Button(Symbol.Okay, "Click this button to request the execution of the task."))
      HeaderButtons.Last.Key = "Okay"
      HeaderButtons.Add(New Button(Symbol.Cancel, "Click this button to close this window without requesting the execution of the task."))
      HeaderButtons.Last.Key = "Cancel"

      AddHandler HeaderButtonClicked, AddressOf ExecuteTaskRequestSheet_HeaderButtonClicked
    End Sub

    ' ===== SIZE

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(800)
    End Function
    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    ' ===== EVENTS

    Private Sub ExecuteTaskRequestSheet_HeaderButtonClicked(pSender As String)
      Dim vContainer As Container = Nothing

      Select Case pSender
        Case "Okay"
          With New ExecuteTaskRequest
            .Task = Task

            .User = ServiceRequestContext.User

            If Task.Parameters.Count > 0 Then
              vContainer = Pages.First.Components(1).CastAs(Of Group).Components.First.CastAs(Of Container) ' (This is necessary to avoid a potential race condition. "GeneralPage.ParametersGroup.Components" may not be accessed here.)
              ' Walks the containers by index up to the parameter count, which lines up only when
              ' every parameter got a container. Each value takes its name from its container's
              ' own parameter, so the display order does not change which name a value gets.
              For I = 0 To Task.Parameters.Count - 1
                .ParameterValues.Add(New ParameterValue)
                With .ParameterValues.Last
                  .ParameterName = DirectCast(vContainer.Components(I), IParameterInputFieldContainer).Parameter.Name
                  .Values.AddRange(DirectCast(vContainer.Components(I), IParameterInputFieldContainer).GetValues)
                End With
              Next
            End If

            .Origin = Request.RequestOrigin.HubService
            ' Stored as not yet processed.
            .HasBeenProcessed = False

            ' Persists only after the task, user, parameter values and origin are all set.
            .Persist()
          End With

          ' Okay and Cancel close the window with results that differ only in the last two flags.
          Window.Close(New Window.WindowResult(Window, Nothing, Nothing, True, False))
        Case "Cancel"
          Window.Close(New Window.WindowResult(Window, Nothing, Nothing, False, True))
      End Select
    End Sub

    ' ===== CONSTRUCTION

    Private _Task As Task = Nothing

    ''' <summary>
    ''' The task must be stored before InitializeUi runs, because building the UI reads its name and
    ''' parameters. The task field is already created by its initializer at that point.
    ''' </summary>
    Friend Sub New(pTask As Task)
      MyBase.New(Symbol.Task, "Execute Task")

      _Task = pTask

      InitializeUi()
    End Sub

    ' ===== PRIVATE CONTROLS & CONVENIENCE PROPERTIES

    Private ReadOnly Property Task As Task
      Get
        Return _Task
      End Get
    End Property

    ' ----- "GENERAL" PAGE

    Private _GeneralPage_GeneralDataGroup_TaskField As New TextField("[@HubService.Ui.ExecuteTaskRequestSheet.GeneralPage.GeneralDataGroup.TaskField.Title@]")
    Private ReadOnly Property GeneralPage_GeneralDataGroup_TaskField As TextField
      Get
        Return _GeneralPage_GeneralDataGroup_TaskField
      End Get
    End Property

  End Class
End Namespace
