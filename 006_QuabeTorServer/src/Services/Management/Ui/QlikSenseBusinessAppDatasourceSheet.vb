' Lets a user edit a Qlik Sense Business app datasource. InitializeUi builds and wires the fields,
' LoadEntityIntoUserInterface fills them from the entity, and WriteEntityFromUserInterface copies
' them back. The app drop-down is filled by asking QlikSenseBusinessProvider for apps, using the
' URL and API key currently typed into the sheet; this happens on load and on the Refresh button.
' Two checkboxes gate dependent fields: the filter checkbox toggles the filter fields directly,
' and the dynamic-culture checkbox goes through UpdateUserInterface for the separator fields. On
' save, values behind an unchecked box are cleared rather than stored.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Connectors.QlikSense
Imports QuabeTor.Server.Data

Namespace Services.Management.Ui

  Friend Class QlikSenseBusinessAppDatasourceSheet
    Inherits DatasourceSheet(Of QlikSenseBusinessAppDatasource)

#Region "Sheet Pages: General"
    Private ReadOnly Property GeneralPage_UrlField As New TextField("[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.UrlField.Title@]")
    Private ReadOnly Property GeneralPage_ApiKeyField As New TextField("[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.ApiKeyField.Title@]")
    ''' <summary>
    ''' Each item in this drop-down carries an app id as its tag, and WriteEntityFromUserInterface
    ''' stores that tag as AppId.
    ''' </summary>
    Private ReadOnly Property GeneralPage_AppField As New DropDownField("[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.AppField.Title@]")
    Private ReadOnly Property GeneralPage_SetFilterBeforeRebuildingCacheField As New CheckboxField("[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.SetFilterBeforeRebuildingCacheField.Title@]")
    Private ReadOnly Property GeneralPage_FilterFieldNameField As New TextField("[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.FilterFieldNameField.Title@]")
    ''' <summary>
    ''' Its expression is written to FilterValue only while the filter checkbox is checked.
    ''' </summary>
    Private ReadOnly Property GeneralPage_FilterValueField As New ExpressionField("[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.FilterValueField.Title@]", ExpressionField.ExpressionType.DatasourcePreCacheRebuildFilterValue)
    Private ReadOnly Property GeneralPage_DefaultThemeIdField As New TextField("[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.DefaultThemeIdField.Title@]")
    Private ReadOnly Property GeneralPage_PreloadAppField As New CheckboxField("[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.PreloadAppField.Title@]")
    Private ReadOnly Property GeneralPage_HasDynamicCultureField As New CheckboxField("[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.HasDynamicCultureField.Title@]")
    Private ReadOnly Property GeneralPage_DynamicThousandsSeparatorField As New TextField("[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.DynamicThousandsSeparatorField.Title@]")
    Private ReadOnly Property GeneralPage_DynamicDecimalSeparatorField As New TextField("[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.DynamicDecimalSeparatorField.Title@]")
#End Region

    Friend Sub New(pDatasource As QlikSenseBusinessAppDatasource)
      MyBase.New(pDatasource)

      Initialize()
    End Sub

    Friend Sub New()
      ' Passes Nothing as the datasource, so both constructors share one initialization path.
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

#Region "Group: ""General"""
      ' Appends to the last component of the first page, so the base InitializeUi must already
      ' have built that page and made a Group its last component. Otherwise First or the cast
      ' throws.
      With CType(Pages.First().Components.Last(), Group).Components
        .Add(GeneralPage_UrlField)

        With GeneralPage_ApiKeyField
          .Multiline = True
          .Height = ComponentLength.FromPercentage(100)
        End With

        .Add(GeneralPage_ApiKeyField)

        ' AddItem returns the button, so its Key can be set inline;
        ' GeneralPage_AppField_ButtonClicked matches on this "Refresh" key.
        GeneralPage_AppField.Buttons.AddItem(New Button(Symbol.Refresh, "[@ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.GeneralPage.AppField.RefreshButton.Tooltip@]")).Key = "Refresh"

        .Add(GeneralPage_AppField)

        AddHandler GeneralPage_AppField.ButtonClicked, AddressOf GeneralPage_AppField_ButtonClicked

        .Add(GeneralPage_SetFilterBeforeRebuildingCacheField)

        ' This handler sets the filter fields' Enabled flags straight from the checkbox, without
        ' going through UpdateUserInterface.
        AddHandler GeneralPage_SetFilterBeforeRebuildingCacheField.CheckedChanged, Sub()
                                                                                     GeneralPage_FilterFieldNameField.Enabled = GeneralPage_SetFilterBeforeRebuildingCacheField.Checked
                                                                                     GeneralPage_FilterValueField.Enabled = GeneralPage_SetFilterBeforeRebuildingCacheField.Checked
                                                                                   End Sub


        ' Both filter fields start disabled and are only enabled by the CheckedChanged handler
        ' above.
        GeneralPage_FilterFieldNameField.Enabled = False
        .Add(GeneralPage_FilterFieldNameField)
        GeneralPage_FilterValueField.Enabled = False
        .Add(GeneralPage_FilterValueField)
        .Add(GeneralPage_DefaultThemeIdField)
        .Add(GeneralPage_PreloadAppField)
        .Add(GeneralPage_HasDynamicCultureField)

        ' Unlike the filter checkbox, this one re-runs the whole UpdateUserInterface, base part
        ' included.
        AddHandler GeneralPage_HasDynamicCultureField.CheckedChanged, Sub()
                                                                        UpdateUserInterface()
                                                                      End Sub

        ' The separator fields start disabled; UpdateUserInterface enables them while the
        ' dynamic-culture box is checked.
        GeneralPage_DynamicThousandsSeparatorField.Enabled = False
        .Add(GeneralPage_DynamicThousandsSeparatorField)
        GeneralPage_DynamicDecimalSeparatorField.Enabled = False
        .Add(GeneralPage_DynamicDecimalSeparatorField)
      End With
#End Region
    End Sub

    ''' <summary>
    ''' Width and height are fixed at 700 by 735 absolute units, whatever the content.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(735)
    End Function

    ''' <summary>
    ''' The list is cleared before the provider is queried, so a failing GetApps leaves it empty.
    ''' Callers catch this: load falls back to the stored id, and Refresh shows a warning.
    ''' </summary>
    Private Sub ReloadAppsDropDown()
      With GeneralPage_AppField
        .Items.Clear()

        ' The query uses the current field text, not the stored entity, so an edited URL or key
        ' takes effect on Refresh. Items are sorted by FullName: apps "B" (id 2) and "A" (id 1)
        ' become A then B. Each item uses the Id as key and tag and the FullName as text.
        For Each lQlikSenseApp In QlikSenseBusinessProvider.GetApps(GeneralPage_UrlField.Text, GeneralPage_ApiKeyField.Text).Select(Function(qApp) qApp).OrderBy(Function(qApp) qApp.FullName)
          .Items.Add(New DropDownInput.DropDownItem(lQlikSenseApp.Id, lQlikSenseApp.FullName, lQlikSenseApp.Id))
        Next
      End With
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' The URL and key must be set before ReloadAppsDropDown, because it reads them from these
      ' fields.
      GeneralPage_UrlField.Text = Me.Entity.Url
      GeneralPage_ApiKeyField.Text = Me.Entity.ApiKey

      ' A connection failure while loading is ignored so the sheet still opens with the stored
      ' address and key. The app list then holds only the stored app id until Refresh succeeds.
      Try
        ReloadAppsDropDown()
      Catch ex As Exception
        If Not String.IsNullOrEmpty(Me.Entity.AppId) Then
          GeneralPage_AppField.Items.Add(New DropDownInput.DropDownItem(Me.Entity.AppId, Me.Entity.AppId, Me.Entity.AppId))
        End If
      End Try

      ' This selection runs after the list is rebuilt, either from the provider or from the stored
      ' id alone.
      GeneralPage_AppField.SelectItemByTag(Me.Entity.AppId)

      GeneralPage_SetFilterBeforeRebuildingCacheField.Checked = Me.Entity.SetFilterBeforeRebuildingCache
      GeneralPage_FilterFieldNameField.Text = Me.Entity.FilterFieldName
      GeneralPage_FilterValueField.Expression = Me.Entity.FilterValue
      GeneralPage_DefaultThemeIdField.Text = Me.Entity.DefaultThemeId
      GeneralPage_PreloadAppField.Checked = Me.Entity.PreloadApp
      GeneralPage_HasDynamicCultureField.Checked = Me.Entity.HasDynamicCulture
      GeneralPage_DynamicThousandsSeparatorField.Text = Me.Entity.DynamicThousandsSeparator
      GeneralPage_DynamicDecimalSeparatorField.Text = Me.Entity.DynamicDecimalSeparator
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Me.Entity.Url = GeneralPage_UrlField.Text
      Me.Entity.ApiKey = GeneralPage_ApiKeyField.Text
      ' With nothing selected, the tag defaults to Nothing, so AppId is saved as Nothing.
      Me.Entity.AppId = GeneralPage_AppField.GetSelectedTag(Of String)(Nothing)

      Me.Entity.SetFilterBeforeRebuildingCache = GeneralPage_SetFilterBeforeRebuildingCacheField.Checked

      ' When unchecked, the filter is wiped so stale values are not kept: the field name becomes
      ' an empty string and the value Nothing.
      If Me.Entity.SetFilterBeforeRebuildingCache Then
        Me.Entity.FilterFieldName = GeneralPage_FilterFieldNameField.Text
        Me.Entity.FilterValue = GeneralPage_FilterValueField.Expression
      Else
        Me.Entity.FilterFieldName = String.Empty
        Me.Entity.FilterValue = Nothing
      End If

      Me.Entity.DefaultThemeId = GeneralPage_DefaultThemeIdField.Text
      Me.Entity.PreloadApp = GeneralPage_PreloadAppField.Checked
      Me.Entity.HasDynamicCulture = GeneralPage_HasDynamicCultureField.Checked

      ' When unchecked, both separators are saved as empty strings, whatever the disabled fields
      ' still show.
      If Me.Entity.HasDynamicCulture Then
        Me.Entity.DynamicThousandsSeparator = GeneralPage_DynamicThousandsSeparatorField.Text
        Me.Entity.DynamicDecimalSeparator = GeneralPage_DynamicDecimalSeparatorField.Text
      Else
        Me.Entity.DynamicThousandsSeparator = String.Empty
        Me.Entity.DynamicDecimalSeparator = String.Empty
      End If
    End Sub

#Region "Create Exception When Connecting To QlikSense Notification"
    ''' <summary>
    ''' Builds a warning from the exception's message and stack trace, with a fixed resource key and
    ''' no format arguments.
    ''' </summary>
    Private Shared Function CreateExceptionWhenConnectingToQlikSenseNotification(pException As Exception) As Notification
      Return New Notification(Notification.NotificationType.Warning,
                              "ManagementService.Ui.QlikSenseBusinessAppDatasourceSheet.Notification.ExceptionWhenConnectingToQlikSense",
                              {},
                              pException.Message,
                              NotificationSupporter.GetStackTrace(pException))
    End Function
#End Region

    ''' <summary>
    ''' The base update runs first, then the separator fields follow the dynamic-culture checkbox.
    ''' </summary>
    Protected Overrides Sub UpdateUserInterface()
      MyBase.UpdateUserInterface()

      GeneralPage_DynamicThousandsSeparatorField.Enabled = GeneralPage_HasDynamicCultureField.Checked
      GeneralPage_DynamicDecimalSeparatorField.Enabled = GeneralPage_HasDynamicCultureField.Checked
    End Sub


    ''' <summary>
    ''' pSender is the clicked button's Key; only "Refresh" is handled, and any other key is
    ''' ignored.
    ''' </summary>
    Private Sub GeneralPage_AppField_ButtonClicked(pSender As String)
      Select Case pSender
        Case "Refresh"
          Try
            ReloadAppsDropDown()
          Catch lException As Exception
            ' A failed refresh is shown as a dialog rather than thrown, and the drop-down stays
            ' empty because it was cleared before the query.
            Page.DisplayNotificationDialog(New NotificationDialog(CreateExceptionWhenConnectingToQlikSenseNotification(lException)))
          End Try
      End Select
    End Sub
  End Class

End Namespace
