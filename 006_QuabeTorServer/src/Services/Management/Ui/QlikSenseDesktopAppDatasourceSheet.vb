' Provides the edit sheet for a Qlik Sense Desktop app datasource, adding fields to the general
' page that the base sheet builds: app choice, pre-cache filter, theme, preload and
' dynamic-culture separators. The app dropdown is filled from the local desktop connector and
' narrowed by the current workspace's stream filter, both at load time and when its refresh button
' is clicked. LoadEntityIntoUserInterface copies entity values into the fields, and
' WriteEntityFromUserInterface copies them back, clearing values whose enabling checkbox is off.
' Each of the two checkboxes sets whether its dependent fields are enabled.
Imports QuabeTor.Server.Connectors.QlikSense
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class QlikSenseDesktopAppDatasourceSheet
    Inherits DatasourceSheet(Of QlikSenseDesktopAppDatasource)

#Region "Ui elements"

    Private ReadOnly Property GeneralPage_AppField As New DropDownField("[@ManagementService.Ui.QlikSenseDesktopAppDatasourceSheet.GeneralPage.AppField.Title@]")
    Private ReadOnly Property GeneralPage_SetFilterBeforeRebuildingCacheField As New CheckboxField("[@ManagementService.Ui.QlikSenseDesktopAppDatasourceSheet.GeneralPage.SetFilterBeforeRebuildingCacheField.Title@]")
    Private ReadOnly Property GeneralPage_FilterFieldNameField As New TextField("[@ManagementService.Ui.QlikSenseDesktopAppDatasourceSheet.GeneralPage.FilterFieldNameField.Title@]")
    Private ReadOnly Property GeneralPage_FilterValueField As New ExpressionField("[@ManagementService.Ui.QlikSenseDesktopAppDatasourceSheet.GeneralPage.FilterValueField.Title@]", ExpressionField.ExpressionType.DatasourcePreCacheRebuildFilterValue)
    Private ReadOnly Property GeneralPage_DefaultThemeIdField As New TextField("[@ManagementService.Ui.QlikSenseDesktopAppDatasourceSheet.GeneralPage.DefaultThemeIdField.Title@]")
    Private ReadOnly Property GeneralPage_PreloadAppField As New CheckboxField("[@ManagementService.Ui.QlikSenseDesktopAppDatasourceSheet.GeneralPage.PreloadAppField.Title@]")
    Private ReadOnly Property GeneralPage_HasDynamicCultureField As New CheckboxField("[@ManagementService.Ui.QlikSenseDesktopAppDatasourceSheet.GeneralPage.HasDynamicCultureField.Title@]")
    Private ReadOnly Property GeneralPage_DynamicThousandsSeparatorField As New TextField("[@ManagementService.Ui.QlikSenseDesktopAppDatasourceSheet.GeneralPage.DynamicThousandsSeparatorField.Title@]")
    Private ReadOnly Property GeneralPage_DynamicDecimalSeparatorField As New TextField("[@ManagementService.Ui.QlikSenseDesktopAppDatasourceSheet.GeneralPage.DynamicDecimalSeparatorField.Title@]")

#End Region 'Ui elements

    ''' <summary>
    ''' VB runs the auto-property initializers right after MyBase.New, so every GeneralPage field
    ''' already exists when Initialize runs.
    ''' </summary>
    Friend Sub New(pDatasource As QlikSenseDesktopAppDatasource)
      MyBase.New(pDatasource)

      Initialize()
    End Sub

    ''' <summary>
    ''' Passes Nothing as the datasource, and LoadSupportingData checks Entity for Nothing before
    ''' reading its AppId.
    ''' </summary>
    Friend Sub New()
      Me.New(Nothing)
    End Sub

#Region "User interface definition"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      'General
      Dim pageLayout As ComponentCollection(Of Component) = Pages.First.Components.Last.CastAs(Of Group)().Components

      ' The button key is the string "Refresh" from NameOf, and the ButtonClicked handler compares
      ' the sender string against that same key.
      GeneralPage_AppField.Buttons.AddItem(New Button(Symbol.Refresh, "[@ManagementService.Ui.QlikSenseDesktopAppDatasourceSheet.GeneralPage.AppField.RefreshButton.Tooltip@]")).Key = NameOf(Symbol.Refresh)
      pageLayout.Add(GeneralPage_AppField)
      AddHandler GeneralPage_AppField.ButtonClicked,
        Sub(pSender As String)
          Select Case pSender
            Case NameOf(Symbol.Refresh)
              Try
                ReloadAppsDropDown()
              Catch ex As Exception
                ' A failing reload, for example when Qlik Sense Desktop can't be reached, is shown
                ' as an exception notification instead of escaping the click handler.
                Page.DisplayNotificationDialog(New NotificationDialog(CreateExceptionWhenConnectingToQlikSenseDesktopNotification(ex)))
              End Try
          End Select
        End Sub
      pageLayout.Add(GeneralPage_SetFilterBeforeRebuildingCacheField)
      AddHandler GeneralPage_SetFilterBeforeRebuildingCacheField.CheckedChanged,
        Sub()
          GeneralPage_FilterFieldNameField.Enabled = GeneralPage_SetFilterBeforeRebuildingCacheField.Checked
          GeneralPage_FilterValueField.Enabled = GeneralPage_SetFilterBeforeRebuildingCacheField.Checked
        End Sub
      ' The filter fields start disabled and are enabled only through the CheckedChanged handler
      ' above.
      GeneralPage_FilterFieldNameField.Enabled = False
      pageLayout.Add(GeneralPage_FilterFieldNameField)
      GeneralPage_FilterValueField.Enabled = False
      pageLayout.Add(GeneralPage_FilterValueField)
      pageLayout.Add(GeneralPage_DefaultThemeIdField)
      pageLayout.Add(GeneralPage_PreloadAppField)
      pageLayout.Add(GeneralPage_HasDynamicCultureField)
      AddHandler GeneralPage_HasDynamicCultureField.CheckedChanged,
        Sub()
          ' Routed through UpdateUserInterface so that the enabled state of the separator fields
          ' is decided in one place.
          UpdateUserInterface()
        End Sub
      GeneralPage_DynamicThousandsSeparatorField.Enabled = False
      pageLayout.Add(GeneralPage_DynamicThousandsSeparatorField)
      GeneralPage_DynamicDecimalSeparatorField.Enabled = False
      pageLayout.Add(GeneralPage_DynamicDecimalSeparatorField)
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(485)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      ' Load data for DropDowns
      Try
        ReloadAppsDropDown()
      Catch ex As Exception
        ' Even if Qlik Sense Desktop is not installed, go on and let the user define the datasource
        ' An edited datasource keeps its app: it is listed by its id alone.
        If Entity IsNot Nothing AndAlso Not String.IsNullOrEmpty(Entity.AppId) Then GeneralPage_AppField.Items.Add(New DropDownInput.DropDownItem(Entity.AppId, Entity.AppId, Entity.AppId))
      End Try
    End Sub

    Private Sub ReloadAppsDropDown()
      Dim qesAppDatasource As New QlikSenseServerAppDatasource

      ' Check workspace filter
      Dim isFilterEmpty As Boolean = True
      Dim allowedStreams As New List(Of String)

      Dim currentWorkspace As Workspace = Nothing
      ' The stream filter comes from the workspace of the current UI session and is read from the
      ' repository again on every reload.
      currentWorkspace = RuntimeContext.Repository.QueryEntity(Of Workspace)(UiServiceRequestContext.Session.CurrentWorkspace.Id)
      ' In VB, comparing a Nothing string with String.Empty gives True, so a missing filter also
      ' counts as empty and lets every app through.
      If currentWorkspace.QlikSenseStreamFilter = String.Empty Then
        isFilterEmpty = True
      Else
        isFilterEmpty = False
        ' Entries are separated by semicolons. For example, "Finance;Sales" admits only apps whose
        ' ContainerName equals "Finance" or "Sales". List.Contains compares case-sensitively, and
        ' spaces around entries are kept.
        allowedStreams.AddRange(currentWorkspace.QlikSenseStreamFilter.Split(CType(";", Char)))
      End If

      With GeneralPage_AppField
        ' Clearing first keeps a refresh from adding duplicates of the earlier list.
        .Items.Clear()
        For Each qlikApp In New QsDesktopConnector().GetAppIdentifiers() _
            .Select(Function(qApp) qApp) _
            .OrderBy(Function(qApp) qApp.FullName)
          If (isFilterEmpty = True OrElse allowedStreams.Contains(qlikApp.ContainerName)) Then
            ' The app id is passed as the first and third argument with FullName between them, the
            ' same shape as the id-only fallback item in LoadSupportingData.
            .Items.Add(New DropDownInput.DropDownItem(qlikApp.AppId, qlikApp.FullName, qlikApp.AppId))
          End If
        Next
      End With
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' Entity.AppId is matched by tag against the dropdown items, so it is found only if the
      ' connector or the id-only fallback listed it.
      GeneralPage_AppField.SelectItemByTag(Entity.AppId)
      GeneralPage_SetFilterBeforeRebuildingCacheField.Checked = Entity.SetFilterBeforeRebuildingCache
      GeneralPage_FilterFieldNameField.Text = Entity.FilterFieldName
      GeneralPage_FilterValueField.Expression = Entity.FilterValue
      GeneralPage_DefaultThemeIdField.Text = Entity.DefaultThemeId
      GeneralPage_PreloadAppField.Checked = Entity.PreloadApp
      GeneralPage_HasDynamicCultureField.Checked = Entity.HasDynamicCulture
      GeneralPage_DynamicThousandsSeparatorField.Text = Entity.DynamicThousandsSeparator
      GeneralPage_DynamicDecimalSeparatorField.Text = Entity.DynamicDecimalSeparator
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' When nothing is selected, the default Nothing is stored as the AppId.
      Entity.AppId = GeneralPage_AppField.GetSelectedTag(Of String)(Nothing)
      Entity.SetFilterBeforeRebuildingCache = GeneralPage_SetFilterBeforeRebuildingCacheField.Checked
      ' When the checkbox is off, the field name is reset to an empty string and the value to
      ' Nothing, so text left in the disabled fields is not saved.
      If Entity.SetFilterBeforeRebuildingCache Then
        Entity.FilterFieldName = GeneralPage_FilterFieldNameField.Text
        Entity.FilterValue = GeneralPage_FilterValueField.Expression
      Else
        Entity.FilterFieldName = String.Empty
        Entity.FilterValue = Nothing
      End If
      Entity.DefaultThemeId = GeneralPage_DefaultThemeIdField.Text
      Entity.PreloadApp = GeneralPage_PreloadAppField.Checked
      Entity.HasDynamicCulture = GeneralPage_HasDynamicCultureField.Checked
      ' The separators follow the same rule: both become empty strings unless dynamic culture is
      ' checked.
      If Entity.HasDynamicCulture Then
        Entity.DynamicThousandsSeparator = GeneralPage_DynamicThousandsSeparatorField.Text
        Entity.DynamicDecimalSeparator = GeneralPage_DynamicDecimalSeparatorField.Text
      Else
        Entity.DynamicThousandsSeparator = String.Empty
        Entity.DynamicDecimalSeparator = String.Empty
      End If
    End Sub

    Private Shared Function CreateExceptionWhenConnectingToQlikSenseDesktopNotification(pException As Exception) As Notification
      ' The notification uses a resource key with no format arguments and carries the exception
      ' message together with its stack trace.
      Return New Notification(Notification.NotificationType.Exception, "ManagementService.Ui.QlikSenseDesktopAppDatasourceSheet.Notification.ExceptionWhenConnectingToQlikSenseDesktop", {}, pException.Message, NotificationSupporter.GetStackTrace(pException))
    End Function

    Protected Overrides Sub UpdateUserInterface()
      MyBase.UpdateUserInterface()

      ' The separator fields are editable only while dynamic culture is checked, which matches
      ' what WriteEntityFromUserInterface saves.
      GeneralPage_DynamicThousandsSeparatorField.Enabled = GeneralPage_HasDynamicCultureField.Checked
      GeneralPage_DynamicDecimalSeparatorField.Enabled = GeneralPage_HasDynamicCultureField.Checked
    End Sub

#End Region 'User interface definition

  End Class

End Namespace
