' Provides the editing sheet for a report subscription, laid out as a general page, an execution
' plan page and an additional settings page. InitializeUi builds the controls once and hooks the
' report drop-down so that each new selection reloads the file type list and rebuilds the
' parameter inputs. LoadSupportingData fills that drop-down, and LoadEntityIntoUserInterface and
' WriteEntityFromUserInterface copy between the entity and the controls. Parameter values are
' matched to input containers by parameter name, so they only land in containers that
' UpdateParameterUi has already built for the selected report. MaySetUser governs whether the user
' field is shown and how the fixed group heights are split.
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Services.Management
Imports QuabeTor.Server.Web
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Data

Namespace Ui
  ''' <summary>
  ''' Sheet bound to a ReportSubscription entity, using the Subscription symbol for all three
  ''' constructors.
  ''' </summary>
  Friend Class ReportSubscriptionSheet
    Inherits EntitySheet(Of ReportSubscription)

#Region "Fields"

    ''' <summary>
    ''' Report to preselect when the sheet is opened for a given report; when set, it overrides the
    ''' report stored in the entity's specification during loading.
    ''' </summary>
    Private _Report As Report = Nothing

#Region "[@Core.Ui.ReportSubscriptionSheet.GeneralPage@]"

#Region "[@Core.Ui.ReportSubscriptionSheet.GeneralPage.GeneralDataGroup@]"

    Private _GeneralPage_GeneralDataGroup_NameField As New TextField("[@Core.Ui.ReportSubscriptionSheet.GeneralPage.GeneralDataGroup.NameField.Title@]")
    Private _GeneralPage_GeneralDataGroup_UserField As New UserContainerField("[@Core.Ui.ReportSubscriptionSheet.GeneralPage.GeneralDataGroup.UserField.Title@]")
    Private _GeneralPage_GeneralDataGroup_ReportField As New DropDownField("[@Core.Ui.ReportSubscriptionSheet.GeneralPage.GeneralDataGroup.ReportField.Title@]")
    Private _GeneralPage_GeneralDataGroup_FileTypeField As New DropDownField("[@Core.Ui.ReportSubscriptionSheet.GeneralPage.GeneralDataGroup.FileTypeField.Title@]")

    Private ReadOnly Property GeneralPage_GeneralDataGroup_NameField As TextField
      Get
        Return _GeneralPage_GeneralDataGroup_NameField
      End Get
    End Property

    Private ReadOnly Property GeneralPage_GeneralDataGroup_UserField As UserContainerField
      Get
        Return _GeneralPage_GeneralDataGroup_UserField
      End Get
    End Property

    Private ReadOnly Property GeneralPage_GeneralDataGroup_ReportField As DropDownField
      Get
        Return _GeneralPage_GeneralDataGroup_ReportField
      End Get
    End Property

    Private ReadOnly Property GeneralPage_GeneralDataGroup_FileTypeField As DropDownField
      Get
        Return _GeneralPage_GeneralDataGroup_FileTypeField
      End Get
    End Property

#End Region

#Region "[@Core.Ui.ReportSubscriptionSheet.GeneralPage.ParametersGroup@]"

    Private _GeneralPage_ParametersGroup As New Group("[@Core.Ui.ReportSubscriptionSheet.GeneralPage.ParametersGroup.Title@]")
    ''' <summary>
    ''' Fills its group and stacks parameter input containers vertically with 10 spacing;
    ''' GetParameterInputFieldContainers scans its Components, so it is the single source of the
    ''' parameter inputs.
    ''' </summary>
    Private _GeneralPage_ParametersGroup_FieldContainer As New Container(ComponentLength.FromPercentage(100), ComponentLength.FromPercentage(100), ControlStackDirection.Vertical, 10.0, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top)

    Private ReadOnly Property GeneralPage_ParametersGroup As Group
      Get
        Return _GeneralPage_ParametersGroup
      End Get
    End Property

    Private ReadOnly Property GeneralPage_ParametersGroup_FieldContainer As Container
      Get
        Return _GeneralPage_ParametersGroup_FieldContainer
      End Get
    End Property

#End Region

#Region "[@Core.Ui.ReportSubscriptionSheet.GeneralPage.DistributionGroup@]"

    Private _GeneralPage_DistributionGroup As New Group("[@Core.Ui.ReportSubscriptionSheet.GeneralPage.DistributionGroup.Title@]")
    Private _GeneralPage_DistributionGroup_AddToLibraryField As New CheckboxField("[@Core.Ui.ReportSubscriptionSheet.GeneralPage.DistributionGroup.AddToLibraryField.Title@]")
    ''' <summary>
    ''' Caption stays empty here because InitializeUi builds it from the current user's e-mail
    ''' address.
    ''' </summary>
    Private _GeneralPage_DistributionGroup_SendByEMailField As New CheckboxField(String.Empty)

    Private ReadOnly Property GeneralPage_DistributionGroup As Group
      Get
        Return _GeneralPage_DistributionGroup
      End Get
    End Property

    Private ReadOnly Property GeneralPage_DistributionGroup_AddToLibraryField As CheckboxField
      Get
        Return _GeneralPage_DistributionGroup_AddToLibraryField
      End Get
    End Property

    Private ReadOnly Property GeneralPage_DistributionGroup_SendByEMailField As CheckboxField
      Get
        Return _GeneralPage_DistributionGroup_SendByEMailField
      End Get
    End Property

#End Region

#End Region

#Region "[@Core.Ui.ReportSubscriptionSheet.ExecutionPlanPage@]"

    Private _ExecutionPlanPage_ExecutionPlanEditor As New ExecutionPlanEditor()

    Private ReadOnly Property ExecutionPlanPage_ExecutionPlanEditor As ExecutionPlanEditor
      Get
        Return _ExecutionPlanPage_ExecutionPlanEditor
      End Get
    End Property

#End Region

#Region "[@Core.Ui.ReportSubscriptionSheet.AdditionalSettingsPage@]"

#Region "[@Core.Ui.ReportSubscriptionSheet.AdditionalSettingsPage.FileTypeSettingsGroup@]"

    Private _AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor As New FileTypeSettingsEditor()

    Private ReadOnly Property AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor As FileTypeSettingsEditor
      Get
        Return _AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor
      End Get
    End Property

#End Region

#End Region

#End Region

#Region "Properties"

#Region "Private"

    Private ReadOnly Property Report As Report
      Get
        Return _Report
      End Get
    End Property

#End Region

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Edits the given subscription; no report is preset, so the entity's own report is selected on
    ''' load.
    ''' </summary>
    Friend Sub New(ByVal pReportSubscription As ReportSubscription)
      MyBase.New(Symbol.Subscription, pReportSubscription)

      Initialize()
    End Sub

    ''' <summary>
    ''' Passes no entity to the base and remembers the report to preselect in
    ''' LoadEntityIntoUserInterface.
    ''' </summary>
    Friend Sub New(ByVal pReport As Report)
      MyBase.New(Symbol.Subscription, Nothing)

      _Report = pReport

      Initialize()
    End Sub

    ''' <summary>
    ''' Passes no entity and presets no report, so the report selection comes from the entity
    ''' specification.
    ''' </summary>
    Friend Sub New()
      MyBase.New(Symbol.Subscription, Nothing)

      _Report = Nothing

      Initialize()
    End Sub

#End Region

#Region "Methods"

#Region "Private"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Pages.AddItem(New SheetPage("[@Core.Ui.ReportSubscriptionSheet.GeneralPage.Title@]")).Components

        With .AddItem(New Group("[@Core.Ui.ReportSubscriptionSheet.GeneralPage.GeneralDataGroup.Title@]")).CastAs(Of Group)()

          ' The general group is 37 taller (205 vs 168) when the user field is visible, and the
          ' parameters group is 37 shorter (228 vs 265), so 205 + 228 + 125 and 168 + 265 + 125
          ' both total 558.
          .Height = GetGeneralDataGroupHeight()

          With .Components

            .Add(GeneralPage_GeneralDataGroup_NameField)
            With GeneralPage_GeneralDataGroup_UserField
              .AllowUser = True
              .AllowUserGroup = False
              ' Only administrators in the management service may pick another owner; for everyone
              ' else the field is hidden and set to the current user on load.
              .Visible = MaySetUser()
            End With
            .Add(GeneralPage_GeneralDataGroup_UserField)

            .Add(GeneralPage_GeneralDataGroup_ReportField)

            ' File types are reloaded before the parameters are rebuilt, and both depend only on
            ' the currently selected report tag.
            AddHandler GeneralPage_GeneralDataGroup_ReportField.SelectionChanged,
            Sub()
              ReloadFileTypes()
              UpdateParameterUi()
            End Sub

            .Add(GeneralPage_GeneralDataGroup_FileTypeField)

            AddHandler GeneralPage_GeneralDataGroup_FileTypeField.SelectionChanged,
            Sub()
              ' With no file type selected, the settings editor falls back to AdobePdfDocument,
              ' matching the default used when writing the entity.
              AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor.FileType = GeneralPage_GeneralDataGroup_FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
            End Sub

          End With

        End With

        With .AddItem(GeneralPage_ParametersGroup).CastAs(Of Group)()
          .Height = GetParametersGroupHeight()
          With .Components.AddItem(GeneralPage_ParametersGroup_FieldContainer).CastAs(Of Container)()
            ' Parameter lists longer than the fixed group height scroll inside this container.
            .CustomCssStyleProperties.Add(CssStylePaddingRightProperty.FromPixels(20))
            .VerticalScrollingType = ControlScrollingType.Always
          End With
        End With

        With .AddItem(GeneralPage_DistributionGroup).CastAs(Of Group)()

          ' Default height while parameters are shown; UpdateParameterUi enlarges it when the
          ' parameters group is hidden.
          .Height = ComponentLength.FromAbsolute(125)

          With .Components

            .Add(GeneralPage_DistributionGroup_AddToLibraryField)

            With GeneralPage_DistributionGroup_SendByEMailField
              ' Without an e-mail address there is nowhere to send the report, so the checkbox is
              ' hidden but still added and its checked state still written back.
              If UiServiceRequestContext.User.EMailAddress = String.Empty Then
                .Visible = False
              Else
                .Caption = UiServiceRequestContext.LanguageDictionary.Localize("[@Core.Ui.ReportSubscriptionSheet.GeneralPage.DistributionGroup.SendByEMailField.Title@]", UiServiceRequestContext.User.EMailAddress)
              End If
            End With
            .Add(GeneralPage_DistributionGroup_SendByEMailField)

          End With

        End With

      End With

      ' The execution plan page holds one untitled group whose only content is the plan editor
      ' stretched to full width.
      With Pages.AddItem(New SheetPage("[@Core.Ui.ReportSubscriptionSheet.ExecutionPlanPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components

        ExecutionPlanPage_ExecutionPlanEditor.Width = ComponentLength.FromPercentage(100)
        .Add(ExecutionPlanPage_ExecutionPlanEditor)

      End With

      With Pages.AddItem(New SheetPage("[@Core.Ui.ReportSubscriptionSheet.AdditionalSettingsPage.Title@]")).Components

        With .AddItem(New Group("[@Core.Ui.ReportSubscriptionSheet.AdditionalSettingsPage.FileTypeSettingsGroup.Title@]")).CastAs(Of Group)().Components

          .Add(AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor)

        End With

      End With

    End Sub

    ''' <summary>
    ''' Fixed window size of 800 by 700, which the absolute group heights below are laid out
    ''' against.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(800)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      With GeneralPage_GeneralDataGroup_ReportField

        .Items.Clear()

        ' Exact type comparison: only HubService itself or ManagementService itself fills the
        ' list, and any other service leaves it empty.
        If UiServiceRequestContext.Service.GetType Is GetType(Hub.HubService) Then

          ' In the hub only reports the user holds Subscribe permission for in the current
          ' workspace are offered, sorted by name; each item is keyed by report id and tagged with
          ' the report object.
          For Each lAuthorization In UiServiceRequestContext.User.GetReportAuthorizations(UiServiceRequestContext.Session.CurrentWorkspace).OrderBy(Function(qAuthorization) qAuthorization.Report.Name)

            If lAuthorization.GrantsPermission(ReportAuthorization.ReportPermission.Subscribe) Then .Items.Add(New DropDownInput.DropDownItem(lAuthorization.Report.Id.ToString, lAuthorization.Report.Name, lAuthorization.Report))

          Next

        ElseIf UiServiceRequestContext.Service.GetType Is GetType(ManagementService) Then

          ' The management service offers every report of the workspace without a permission
          ' check.
          For Each lReport In WorkspaceContext.GetReports().OrderBy(Function(qReport) qReport.Name)

            .Items.Add(New DropDownInput.DropDownItem(lReport.Id.ToString, lReport.Name, lReport))

          Next

        End If

        ' Selects the first report, or nothing when the list is empty.
        .SelectFirstOrNone()

      End With

    End Sub

    Private Sub ReloadFileTypes()

      Dim lReport As Report = Nothing

      lReport = GeneralPage_GeneralDataGroup_ReportField.GetSelectedTag(Of Report)(Nothing)

      With GeneralPage_GeneralDataGroup_FileTypeField

        .Items.Clear()

        ' Without a selected report the file type list stays empty; otherwise it offers exactly
        ' the report's supported file types.
        If lReport IsNot Nothing Then

          .PopulateSelectedEnumValues(lReport.GetSupportedFileTypes.ToArray)

        End If

      End With

    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()

      Dim lParameterInputFieldContainer As IParameterInputFieldContainer = Nothing

      GeneralPage_GeneralDataGroup_NameField.Text = Entity.Name

      ' A report preset through the constructor wins over the one stored in the subscription.
      If Report Is Nothing Then
        GeneralPage_GeneralDataGroup_ReportField.SelectItemByTag(Entity.Specification.Report)
      Else
        GeneralPage_GeneralDataGroup_ReportField.SelectItemByTag(Report)
      End If

      ' Runs after the report selection, so the file type list it searches belongs to the newly
      ' selected report.
      GeneralPage_GeneralDataGroup_FileTypeField.SelectItemByTag(Entity.Specification.FileType)

      If MaySetUser() Then
        GeneralPage_GeneralDataGroup_UserField.Value = Entity.User
      Else
        GeneralPage_GeneralDataGroup_UserField.Value = UiServiceRequestContext.User
      End If

      ' Values are matched by parameter name; a stored value whose parameter has no container, for
      ' example one no longer in the report, is silently skipped.
      For Each lParameterValue In Entity.Specification.ParameterValues

        lParameterInputFieldContainer = GetParameterInputFieldContainer(lParameterValue.ParameterName)

        If lParameterInputFieldContainer IsNot Nothing Then
          lParameterInputFieldContainer.SetValues(lParameterValue.Values)
        End If

      Next

      GeneralPage_DistributionGroup_AddToLibraryField.Checked = Entity.AddToLibrary
      GeneralPage_DistributionGroup_SendByEMailField.Checked = Entity.SendByEMail

      ExecutionPlanPage_ExecutionPlanEditor.Entity = Entity.ExecutionPlan

      AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor.Entity = Entity.Specification.FileTypeSettings

    End Sub

    ''' <summary>
    ''' Reads every control back; with nothing selected the report becomes Nothing and the file type
    ''' becomes AdobePdfDocument.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()

      Entity.Name = GeneralPage_GeneralDataGroup_NameField.Text
      Entity.Specification.Report = GeneralPage_GeneralDataGroup_ReportField.GetSelectedTag(Of Report)(Nothing)
      Entity.Specification.FileType = GeneralPage_GeneralDataGroup_FileTypeField.GetSelectedTag(Of FileType)(FileType.AdobePdfDocument)
      ' For non-administrators the field was loaded with the current user, so the subscription is
      ' saved under that user.
      Entity.User = GeneralPage_GeneralDataGroup_UserField.Value

      ' Parameter values are rebuilt from scratch, which drops values for parameters the current
      ' report no longer has.
      Entity.Specification.ParameterValues.Clear()

      ' Hidden parameters have containers too, so their values are saved along with the visible
      ' ones.
      For Each lParameterInputFieldContainer In GetParameterInputFieldContainers()

        Entity.Specification.ParameterValues.Add(New ParameterValue)

        With Entity.Specification.ParameterValues.Last

          .ParameterName = lParameterInputFieldContainer.Parameter.Name
          .Values.AddRange(lParameterInputFieldContainer.GetValues)

        End With

      Next

      Entity.AddToLibrary = GeneralPage_DistributionGroup_AddToLibraryField.Checked
      Entity.SendByEMail = GeneralPage_DistributionGroup_SendByEMailField.Checked

      ' The execution plan and file type settings are replaced by what the editors return, not
      ' merged into the existing objects.
      Entity.ExecutionPlan = ExecutionPlanPage_ExecutionPlanEditor.GetEntity()

      Entity.Specification.FileTypeSettings = AdditionalSettingsPage_FileTypeSettingsGroup_FileTypeSettingsEditor.GetEntity

    End Sub

    Private Sub UpdateParameterUi()

      Dim lReport As Report = Nothing
      Dim lVisibleParameterCount As Integer = 0

      lReport = GeneralPage_GeneralDataGroup_ReportField.GetSelectedTag(Of Report)(Nothing)

      ' No report or a report without parameters: the group is hidden and the distribution group
      ' grows into its space (400, or 363 with the user field).
      If lReport Is Nothing OrElse lReport.Parameters.Count = 0 Then
        GeneralPage_ParametersGroup_FieldContainer.Components.Clear()
        GeneralPage_ParametersGroup.Visible = False
        GeneralPage_DistributionGroup.Height = GetExpandedDistributionGroupHeight()
      Else

        With GeneralPage_ParametersGroup_FieldContainer.Components
          .Clear()
          ' Containers are built in DisplayIndex order, one per parameter whose specification is
          ' one of the four known types.
          For Each lParameter In lReport.Parameters.OrderBy(Function(qParameter) qParameter.InputFieldSpecification.DisplayIndex)
            Select Case lParameter.InputFieldSpecification.GetType
              Case GetType(TextParameterInputFieldSpecification)
                .Add(New TextParameterInputFieldContainer(lParameter))
              Case GetType(DateTimeParameterInputFieldSpecification)
                .Add(New DateTimeParameterInputFieldContainer(lParameter))
              Case GetType(DropDownParameterInputFieldSpecification)
                .Add(New DropDownParameterInputFieldContainer(lParameter))
              Case GetType(BrowserParameterInputFieldSpecification)
                .Add(New BrowserParameterInputFieldContainer(lParameter))
            End Select
            ' Hidden parameters keep an invisible container so their values still round-trip
            ' through load and save.
            .Last.Visible = Not lParameter.InputFieldSpecification.Hidden
            If Not lParameter.InputFieldSpecification.Hidden Then lVisibleParameterCount += 1
          Next
        End With

        ' If every parameter is hidden, the group stays visible but its field container is hidden.
        If lVisibleParameterCount = 0 Then
          GeneralPage_ParametersGroup_FieldContainer.Visible = False
        Else
          GeneralPage_ParametersGroup_FieldContainer.Visible = True
        End If

        GeneralPage_ParametersGroup.Visible = True
        ' Restores the default height, because an earlier selection may have expanded the
        ' distribution group.
        GeneralPage_DistributionGroup.Height = ComponentLength.FromAbsolute(125)

      End If

    End Sub

    ''' <summary>
    ''' Linear search returning the first container whose parameter name matches, or Nothing when
    ''' none does.
    ''' </summary>
    Private Function GetParameterInputFieldContainer(ByVal pParameterName As String) As IParameterInputFieldContainer

      For Each lParameterInputFieldContainer In GetParameterInputFieldContainers()

        If lParameterInputFieldContainer.Parameter.Name = pParameterName Then
          Return lParameterInputFieldContainer
        End If

      Next

      Return Nothing

    End Function

    ''' <summary>
    ''' Builds a new list on each call, skipping any component of the field container that is not a
    ''' parameter input.
    ''' </summary>
    Private Function GetParameterInputFieldContainers() As IEnumerable(Of IParameterInputFieldContainer)

      Dim lParameterInputFieldContainers As New List(Of IParameterInputFieldContainer)

      For Each lComponent In GeneralPage_ParametersGroup_FieldContainer.Components

        If TypeOf lComponent Is IParameterInputFieldContainer Then lParameterInputFieldContainers.Add(lComponent)

      Next

      Return lParameterInputFieldContainers

    End Function

    ''' <summary>
    ''' True only for administrators working in the management service; TypeOf also accepts
    ''' subclasses of ManagementService.
    ''' </summary>
    Private Function MaySetUser() As Boolean

      If TypeOf UiServiceRequestContext.Service Is ManagementService AndAlso UiServiceRequestContext.User.Type = UserType.Administrator Then
        Return True
      Else
        Return False
      End If

    End Function

    ''' <summary>
    ''' 37 taller when the user field is shown, to make room for its row.
    ''' </summary>
    Private Function GetGeneralDataGroupHeight() As ComponentLength

      If Not MaySetUser() Then
        Return ComponentLength.FromAbsolute(168)
      Else
        Return ComponentLength.FromAbsolute(205)
      End If

    End Function

    ''' <summary>
    ''' Shrinks by the same 37 that the general group grows, keeping the page total unchanged.
    ''' </summary>
    Private Function GetParametersGroupHeight() As ComponentLength

      If Not MaySetUser() Then
        Return ComponentLength.FromAbsolute(265)
      Else
        Return ComponentLength.FromAbsolute(228)
      End If

    End Function

    ''' <summary>
    ''' Distribution height used when the parameters group is hidden; for example 168 + 400 without
    ''' the user field equals 205 + 363 with it.
    ''' </summary>
    Private Function GetExpandedDistributionGroupHeight() As ComponentLength

      If Not MaySetUser() Then
        Return ComponentLength.FromAbsolute(400)
      Else
        Return ComponentLength.FromAbsolute(363)
      End If

    End Function

#End Region

#End Region

  End Class

End Namespace
