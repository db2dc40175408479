' Shows an execution log as a vertically scrolling list with one row per entry. Assigning Log
' rebuilds every row through ReloadEntries, which asks the log for each entry paired with an
' indent level and builds an ExecutionLogViewerEntry from each pair. Each row lays out a
' notification symbol, the user's local time of occurrence and the indented, localized message.
' When the notification has more to show, the row also shows a button that opens a
' NotificationDialog for it.
Namespace Ui
  Friend Class ExecutionLogViewer
    Inherits SizableControl

    ''' <summary>
    ''' One horizontal row for a single log entry. The constructor adds its four children in a fixed
    ''' order. The Symbol, DateTimeOfOccurrenceLabel, MessageLabel and ViewDetailsButton accessors
    ''' find them by position (first, 1, 2, last), so inserting or reordering children breaks them.
    ''' </summary>
    Friend Class ExecutionLogViewerEntry
      Inherits Control

#Region "Component factory"

      ''' <summary>
      ''' Maps the notification type to the matching symbol. Any type outside the four listed yields
      ''' Nothing.
      ''' </summary>
      Private Shared Function GetSymbol(ByVal pEntry As Execution.ExecutionLogEntry) As Symbol
        Dim lSymbol As Symbol

        Select Case pEntry.Notification.Type
          Case Data.Notification.NotificationType.Question
            lSymbol = Ui.Symbol.Question
          Case Data.Notification.NotificationType.Information
            lSymbol = Ui.Symbol.Information
          Case Data.Notification.NotificationType.Warning
            lSymbol = Ui.Symbol.Warning
          Case Data.Notification.NotificationType.Exception
            lSymbol = Ui.Symbol.Exception
          Case Else
            lSymbol = Nothing
        End Select
        GetSymbol = lSymbol
      End Function

#End Region

      ''' <summary>
      ''' Assigned at the end of the constructor and read by the details button handler to know
      ''' which notification to show.
      ''' </summary>
      Private _Entry As Execution.ExecutionLogEntry = Nothing

      Private ReadOnly Property Symbol As Symbol
        Get
          Symbol = ChildComponents.First().CastAs(Of Symbol)()
        End Get
      End Property

      Private ReadOnly Property DateTimeOfOccurrenceLabel As Label
        Get
          DateTimeOfOccurrenceLabel = ChildComponents(1).CastAs(Of Label)()
        End Get
      End Property

      Private ReadOnly Property MessageLabel As Label
        Get
          MessageLabel = ChildComponents(2).CastAs(Of Label)()
        End Get
      End Property

      Private ReadOnly Property ViewDetailsButton As Button
        Get
          ViewDetailsButton = ChildComponents.Last().CastAs(Of Button)()
        End Get
      End Property

      Private ReadOnly Property Entry As Execution.ExecutionLogEntry
        Get
          Entry = _Entry
        End Get
      End Property

      Friend Sub New(ByVal pEntry As Execution.ExecutionLogEntry, ByVal pIndentLevel As Integer)
        ChildComponents.AddItems(GetSymbol(pEntry), _
                                 New Label(), _
                                 New Label(), _
                                 New Button(Ui.Symbol.View, "[@Core.Ui.LogViewer.Table.ViewEntryDetailsButton.Tooltip@]"))

        ' Only information, warning and exception symbols get an extra CSS class; a question
        ' symbol keeps its default styling.
        With pEntry
          Select Case .Notification.Type
            Case Data.Notification.NotificationType.Information
              Symbol.CustomCssClassName = "Base_ExecutionLogViewer_Entry_InformationSymbol"
            Case Data.Notification.NotificationType.Warning
              Symbol.CustomCssClassName = "Base_ExecutionLogViewer_Entry_WarningSymbol"
            Case Data.Notification.NotificationType.Exception
              Symbol.CustomCssClassName = "Base_ExecutionLogViewer_Entry_ExceptionSymbol"
          End Select

          Symbol.Width = Web.CssStyleWidthProperty.FromPixels(17)
          ' The time is stored in UTC. It is converted to the current user's local time and then
          ' formatted with that user's long time format.
          DateTimeOfOccurrenceLabel.Text = Services.ServiceRequestContext.User.FormatLongTime(Services.ServiceRequestContext.User.ConvertUtcToLclDateTime(.DateTimeOfOccurrenceUtc))
          DateTimeOfOccurrenceLabel.Width = ComponentLength.FromAbsolute(65)
          With MessageLabel
            .Text = pEntry.Notification.Message.GetLocalizedText()

            ' Each indent level adds 20 pixels of left padding, so level 2 gives 40 px. Level 0 or
            ' a negative level adds no padding property at all.
            If pIndentLevel > 0 Then .CustomCssStyleProperties.Add(Web.CssStylePaddingLeftProperty.FromPixels(CInt(pIndentLevel * 20.0)))
          End With

          ' The details button is always created, which keeps the positional accessors valid. It
          ' is shown and wired to its handler only when the notification has additional
          ' information or a stack trace.
          If .Notification.HasAdditionalInformation OrElse .Notification.HasStackTrace Then
            ViewDetailsButton.Visible = True
            AddHandler ViewDetailsButton.Clicked, AddressOf ViewDetailsButton_Clicked
          Else
            ViewDetailsButton.Visible = False
          End If

          _Entry = pEntry
        End With
      End Sub

      Protected Overrides Function GetBoxCssClassName() As String
        GetBoxCssClassName = "Base_ExecutionLogViewer_Entry"
      End Function

      Friend Overrides Function GetBoxWidth() As ComponentLength
        GetBoxWidth = ComponentLength.FromAutomatic()
      End Function

      Friend Overrides Function GetBoxHeight() As ComponentLength
        GetBoxHeight = ComponentLength.FromAutomatic()
      End Function

      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        GetBoxStackDirection = ControlStackDirection.Horizontal
      End Function

      Protected Overrides Function GetBoxStackSpacing() As Double
        GetBoxStackSpacing = 8
      End Function

      Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
        Return ControlHorizontalAlignment.Left
      End Function

      Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
        Return ControlVerticalAlignment.Center
      End Function

      ''' <summary>
      ''' Opens a dialog for the stored entry's notification; pSender is not used.
      ''' </summary>
      Private Sub ViewDetailsButton_Clicked(ByVal pSender As String)
        Page.DisplayNotificationDialog(New NotificationDialog(Entry.Notification))
      End Sub
    End Class

    ''' <summary>
    ''' Holds the log being shown. It starts as Nothing, which leaves the viewer without rows.
    ''' </summary>
    Private ReadOnly m_Log As New ComponentScalarProperty(Of Execution.ExecutionLog)(Me, Nothing)

    Public Sub New()
    End Sub

    Friend Property Log As Execution.ExecutionLog
      Get
        Log = m_Log.Value
      End Get
      Set(ByVal pValue As Execution.ExecutionLog)
        ' Every assignment, even of the same log, clears and rebuilds all rows.
        m_Log.Value = pValue

        ReloadEntries()
      End Set
    End Property

    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      GetBoxStackDirection = ControlStackDirection.Vertical
    End Function

    Protected Overrides Function GetBoxStackSpacing() As Double
      GetBoxStackSpacing = 0
    End Function

    Protected Overrides Function GetBoxVerticalScrollingType() As ControlScrollingType
      GetBoxVerticalScrollingType = ControlScrollingType.Always
    End Function

    Protected Overrides Function GetBoxHorizontalScrollingType() As ControlScrollingType
      GetBoxHorizontalScrollingType = ControlScrollingType.Automatic
    End Function

    ''' <summary>
    ''' Existing rows are cleared first, so repeated loads never duplicate them. CalculateIndents
    ''' supplies each entry with its indent as a Short, and rows are added in the order it yields
    ''' them.
    ''' </summary>
    Private Sub ReloadEntries()
      ChildComponents.Clear()

      If Log IsNot Nothing Then
        For Each lLogEntry As KeyValuePair(Of Execution.ExecutionLogEntry, Short) In Log.CalculateIndents()
          With lLogEntry
            ChildComponents.Add(New ExecutionLogViewerEntry(.Key, .Value))
          End With
        Next
      End If
    End Sub
  End Class
End Namespace
