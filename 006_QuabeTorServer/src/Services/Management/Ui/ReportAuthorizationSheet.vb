' Provides the edit form for a single ReportAuthorization, which links a report, a user container
' and a set of permissions. The constructor creates all four fields before calling Initialize, so
' the overridden hooks below can use them. When a Report is supplied, the sheet is locked to that
' report: the report drop-down is hidden, its name appears in a read-only text field, and that
' report is written to the entity whatever the drop-down holds. Without a Report, the user picks
' one from the drop-down.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class ReportAuthorizationSheet

    Inherits EntitySheet(Of ReportAuthorization)

#Region "Components"

    Private ReadOnly Property GeneralPage_ReportField As DropDownField

    Private ReadOnly Property GeneralPage_ReportNameField As TextField

    Private ReadOnly Property GeneralPage_UserContainerField As UserContainerField

    Private ReadOnly Property GeneralPage_PermissionsField As EnumsField(Of ReportAuthorization.ReportPermission)

#End Region

#Region "Properties"

    ''' <summary>
    ''' Fixed report for this sheet, or Nothing; it decides field visibility and overrides the
    ''' drop-down selection when the entity is written.
    ''' </summary>
    Private ReadOnly Property Report As Report = Nothing

#End Region

#Region "Constructors"

    Friend Sub New()

      Me.New(Nothing, Nothing)

    End Sub

    Friend Sub New(pReportAuthorization As ReportAuthorization)

      Me.New(pReportAuthorization, Nothing)

    End Sub

    Friend Sub New(pReport As Report)

      Me.New(Nothing, pReport)

    End Sub

    ''' <summary>
    ''' The other three constructors forward here with Nothing for the missing argument.
    ''' </summary>
    Friend Sub New(pReportAuthorization As ReportAuthorization, pReport As Report)

      MyBase.New(Symbol.Authorization, pReportAuthorization)

      _GeneralPage_ReportField = New DropDownField("[@ManagementService.Ui.ReportAuthorizationSheet.GeneralPage.ReportField.Title@]")
      _GeneralPage_ReportNameField = New TextField("[@ManagementService.Ui.ReportAuthorizationSheet.GeneralPage.ReportNameField.Title@]")
      _GeneralPage_UserContainerField = New UserContainerField("[@ManagementService.Ui.ReportAuthorizationSheet.GeneralPage.UserContainerField.Title@]")
      _GeneralPage_PermissionsField = New EnumsField(Of ReportAuthorization.ReportPermission)("[@ManagementService.Ui.ReportAuthorizationSheet.GeneralPage.PermissionsField.Title@]")
      _Report = pReport

      Initialize()

    End Sub

    Protected Overrides Sub InitializeUi()

      MyBase.InitializeUi()

#Region "General"

      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ReportAuthorizationSheet.GeneralPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group).Components
        ' Exactly one of the report drop-down and the read-only report name is visible, depending
        ' on whether a fixed Report was given.
        If Report IsNot Nothing Then GeneralPage_ReportField.Visible = False
        .Add(GeneralPage_ReportField)
        With GeneralPage_ReportNameField
          .IsReadOnly = True

          If Report Is Nothing Then .Visible = False
        End With
        .Add(GeneralPage_ReportNameField)
        .Add(GeneralPage_UserContainerField)
        .Add(GeneralPage_PermissionsField)
      End With

#End Region

    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength

      Return ComponentLength.FromAbsolute(600)

    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength

      Return ComponentLength.FromAbsolute(350)

    End Function

#End Region

    Protected Overrides Sub LoadSupportingData()

      MyBase.LoadSupportingData()

      With GeneralPage_ReportField.Items
        .Clear()

        ' Reports are listed alphabetically. Each item carries the Report object as its tag, so
        ' SelectItemByTag and GetSelectedTag can match entities rather than strings.
        For Each reportItem As Report In WorkspaceContext.GetReports().OrderBy(Function(qReport) qReport.Name)
          .Add(New DropDownInput.DropDownItem(reportItem.Id.ToString, reportItem.Name, reportItem))
        Next
      End With

      ' The read-only name field is filled only when it is visible.
      If Report IsNot Nothing Then GeneralPage_ReportNameField.Text = Report.Name

    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()

      ' The drop-down is selected by the entity's report even when it is hidden, so it still
      ' mirrors the stored value.
      GeneralPage_ReportField.SelectItemByTag(Entity.Report)
      GeneralPage_UserContainerField.Value = Entity.UserContainer
      GeneralPage_PermissionsField.Values = Entity.Permissions

    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()

      ' A fixed Report always wins; otherwise the drop-down's tag is used, or Nothing if no item
      ' is selected.
      Entity.Report = If(Report IsNot Nothing, Report, GeneralPage_ReportField.GetSelectedTag(Of Report)(Nothing))
      Entity.UserContainer = DirectCast(GeneralPage_UserContainerField.Value, UserContainer)
      Entity.Permissions = GeneralPage_PermissionsField.Values

    End Sub

  End Class
End Namespace
