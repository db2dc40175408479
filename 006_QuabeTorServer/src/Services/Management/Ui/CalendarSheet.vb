' Edits a calendar entity on one page that holds a name field and a multiline field with one
' date-time per line. The base sheet drives the cycle: InitializeUi builds the fields,
' LoadEntityIntoUserInterface copies the entity into them, and WriteEntityFromUserInterface parses
' the text back onto the entity.
Imports System.Drawing
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class CalendarSheet
    Inherits EntitySheet(Of Calendar)

#Region "General Page"

    Private WithEvents GeneralPage_NameField As TextField = New TextField("[@ManagementService.Ui.CalendarSheet.GeneralPage.NameField.Title@]")
    Private WithEvents GeneralPage_DateTimesField As TextField = New TextField("[@ManagementService.Ui.CalendarSheet.GeneralPage.DateTimesField.Title@]")

#End Region

    Friend Sub New(pCalendar As Calendar)
      MyBase.New(Symbol.Calendar, pCalendar)

      Me.Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.CalendarSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(Me.GeneralPage_NameField)
        With Me.GeneralPage_DateTimesField
          .Multiline = True
          .Height = ComponentLength.FromPercentage(100)
        End With
        .Add(Me.GeneralPage_DateTimesField)
      End With
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(650)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(550)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      Me.GeneralPage_NameField.Text = Me.Entity.Name

      ' Each stored value is written in invariant culture as year-month-day, a literal T, then
      ' 24-hour hours and minutes, so seconds never appear in the text; entries are joined one per
      ' line.
      Me.GeneralPage_DateTimesField.Text = String.Join(Environment.NewLine, Me.Entity.DateTimes.Select(Function(pValue) pValue.ToString("yyyy-MM-ddTHH:mm", System.Globalization.CultureInfo.InvariantCulture)))
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      Dim vDateTime As DateTime = Nothing
      Dim vDateTimes As New List(Of DateTime)

      Me.Entity.Name = Me.GeneralPage_NameField.Text

      ' Splitting on line feed alone separates entries for both LF and CRLF endings. Blank or
      ' whitespace-only lines are skipped, and a line that fails invariant-culture parsing is
      ' dropped without any message, so a mistyped entry silently disappears on save.
      For Each vString In Me.GeneralPage_DateTimesField.Text.Split(ControlChars.Lf)
        If vString.Trim().Length <> 0 Then
          If DateTime.TryParse(vString, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, vDateTime) Then
            vDateTimes.Add(DateTimeSupporter.GetMinuteDateTime(DateTimeSupporter.GetNeutralDateTime(vDateTime)))
          End If
        End If
      Next

      ' The whole array is replaced, in the order typed, and duplicate entries are kept.
      Me.Entity.DateTimes = vDateTimes.ToArray
    End Sub

  End Class

End Namespace
