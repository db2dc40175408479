' Provides the settings sheet that edits the single server configuration record, split into
' general, service endpoint and additional settings pages. The base sheet drives the cycle:
' InitializeUi builds the controls, LoadSupportingData fills the drop-downs,
' LoadEntityIntoUserInterface copies the entity into the fields, and WriteEntityFromUserInterface
' copies them back. BeforeSave checks the Windows service account before persistence.
' AfterEntityPersistence compares the old and new records to decide whether credentials, SSL
' bindings, services or the whole runtime must be updated. Service endpoints are edited directly
' on the entity's collection, and the table is rebuilt from it after every change.
Imports System.Globalization
Imports System.Linq.Enumerable
Imports QuabeTor.Server.Connectors.QlikView
Imports QuabeTor.Server.Cryptography
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Platform.Windows
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class ServerConfigurationSheet
    Inherits EntitySheet(Of ServerConfiguration)

    ''' <summary>
    ''' Editor for the service account, limited to Windows credentials; BeforeSave validates what it
    ''' returns against the operating system.
    ''' </summary>
    Private ReadOnly Property GeneralPage_AuthenticationGroup_CredentialsEditor As CredentialsEditor =
      New CredentialsEditor(Credentials.CredentialsType.Windows)

    Private ReadOnly Property GeneralPage_NetworkGroup_FullyQualifiedDomainNameField As TextField =
      New TextField("[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.NetworkGroup.FullyQualifiedDomainNameField.Title@]")

    Private ReadOnly Property GeneralPage_NetworkGroup_EnableHttpField As CheckboxField =
      New CheckboxField("[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.NetworkGroup.EnableHttpField.Title@]")
    ''' <summary>
    ''' Ports are bounded to 1..32000 so the later CShort conversion in WriteEntityFromUserInterface
    ''' cannot overflow, because Short tops out at 32767.
    ''' </summary>
    Private ReadOnly Property GeneralPage_NetworkGroup_HttpPortField As NumberField =
      New NumberField("[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.NetworkGroup.HttpPortField.Title@]", 1, 32000)

    Private ReadOnly Property GeneralPage_NetworkGroup_EnableHttpsField As CheckboxField =
      New CheckboxField("[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.NetworkGroup.EnableHttpsField.Title@]")
    Private ReadOnly Property GeneralPage_NetworkGroup_HttpsPortField As NumberField =
      New NumberField("[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.NetworkGroup.HttpsPortField.Title@]", 1, 32000)
    ''' <summary>
    ''' Holds the thumbprint of the HTTPS certificate; its extra button can fill it with a freshly
    ''' created self-signed certificate.
    ''' </summary>
    Private ReadOnly Property GeneralPage_NetworkGroup_HttpsCertificateThumbprintField As TextField =
      New TextField("[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.NetworkGroup.HttpsCertificateThumbprintField.Title@]")

    Private ReadOnly Property GeneralPage_DebuggingGroup_EnableDebugModeField As CheckboxField =
      New CheckboxField("[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.DebuggingGroup.EnableDebugModeField.Title@]")

    ''' <summary>
    ''' Five columns: URL folder, service and authentication method share the width 34/33/33
    ''' percent, and two fixed 20-unit columns hold the per-row Edit and Delete buttons added in
    ''' ReloadServiceEndpointsTable.
    ''' </summary>
    Private ReadOnly Property ServiceEndpointsPage_EndpointsTable As Table =
      New Table({New Table.TableColumn("[@ManagementService.Ui.ServerConfigurationSheet.ServiceEndpointsPage.EndpointsTable.UrlFolderColumn.Title@]", ComponentLength.FromPercentage(34), ControlHorizontalAlignment.Left),
                 New Table.TableColumn("[@ManagementService.Ui.ServerConfigurationSheet.ServiceEndpointsPage.EndpointsTable.ServiceColumn.Title@]", ComponentLength.FromPercentage(33), ControlHorizontalAlignment.Left),
                 New Table.TableColumn("[@ManagementService.Ui.ServerConfigurationSheet.ServiceEndpointsPage.EndpointsTable.AuthenticationMethodColumn.Title@]", ComponentLength.FromPercentage(33), ControlHorizontalAlignment.Left),
                 New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                 New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)})
    Private ReadOnly Property ServiceEndpointsPage_CreateButton As Button =
      New Button(Symbol.Create, "[@ManagementService.Ui.ServerConfigurationSheet.ServiceEndpointsPage.CreateButton.Caption@]", "[@ManagementService.Ui.ServerConfigurationSheet.ServiceEndpointsPage.CreateButton.Tooltip@]")
    Private ReadOnly Property ServiceEndpointsPage_DefaultUrlFolderField As TextField =
      New TextField("[@ManagementService.Ui.ServerConfigurationSheet.ServiceEndpointsPage.DefaultUrlFolderField.Title@]")

    ''' <summary>
    ''' Session timeout in whole minutes, from 5 up to 1440, which is one day; converted to a
    ''' TimeSpan on write.
    ''' </summary>
    Private ReadOnly Property AdditionalSettingsPage_SessionsGroup_SessionTimeoutField As NumberField =
      New NumberField("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.SessionsGroup.SessionTimeoutField.Title@]", 5, 1440)

    Private ReadOnly Property AdditionalSettingsPage_LocalizationGroup_DefaultCultureField As DropDownField =
      New DropDownField("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.LocalizationGroup.DefaultCultureField.Title@]")

    Private ReadOnly Property AdditionalSettingsPage_EMailingGroup_DefaultEMailServerField As DropDownField =
      New DropDownField("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.EMailingGroup.DefaultEMailServerField.Title@]")

    ''' <summary>
    ''' Hour of day for the repository clean-up, 0 through 23.
    ''' </summary>
    Private ReadOnly Property AdditionalSettingsPage_RepositoryGroup_CleanUpHourField As NumberField =
      New NumberField("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.RepositoryGroup.CleanUpHourField.Title@]", 0, 23)

    ''' <summary>
    ''' The upper bound comes from the license's ParallelExecutions value; with no license the
    ''' null-conditional yields Nothing and the bound falls back to 1, so the field then only
    ''' accepts 1.
    ''' </summary>
    Private ReadOnly Property AdditionalSettingsPage_ExecutionEngineGroup_ParallelExecutionsField As NumberField =
      New NumberField("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.ExecutionEngineGroup.ParallelExecutionsField.Title@]", 1, If(LicenseConfiguration.GetLicense()?.ParallelExecutions, 1))
    Private ReadOnly Property AdditionalSettingsPage_LibraryGroup_ActivateDefaultTimeBasedLibraryReportDocumentExpirationField As CheckboxField =
      New CheckboxField("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.LibraryGroup.ActivateDefaultTimeBasedLibraryReportDocumentExpirationField.Title@]")
    ''' <summary>
    ''' Starts disabled in InitializeUi and is enabled only while the expiration checkbox above it
    ''' is checked.
    ''' </summary>
    Private ReadOnly Property AdditionalSettingsPage_LibraryGroup_DefaultMaximumLibraryReportDocumentAgeField As TimeSpanField =
      New TimeSpanField("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.LibraryGroup.DefaultMaximumLibraryReportDocumentAgeField.Title@]")

    ''' <summary>
    ''' Connection timeout in minutes, 1 to 1440, stored as a TimeSpan on write.
    ''' </summary>
    Private ReadOnly Property AdditionalSettingsPage_QlikSenseConnectionGroup_TimeoutFld As NumberField =
      New NumberField("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.QlikSenseConnectionGroup.TimeoutField.Title@]", 1, 1440)

    Friend Sub New()
      ' Reads the persisted server configuration and hands it to the base sheet as the entity
      ' being edited.
      MyBase.New(Symbol.Server, ServerConfiguration.Read())

      Me.Initialize()
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' On a restricted SaaS edition the whole General page (service account, network, debugging)
      ' is left out, and its fields keep whatever values LoadEntityIntoUserInterface puts in them.
      If (Not EditionSupporter.IsSaasEditionRestricted()) Then
        With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.Title@]")).Components

          With .AddItem(New Group("[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.AuthenticationGroup.Title@]")).CastAs(Of Group)()
            ' Fixed height for the credentials editor, while the other groups stretch to the full
            ' page height.
            .Height = ComponentLength.FromAbsolute(170)

            .Components.Add(Me.GeneralPage_AuthenticationGroup_CredentialsEditor)
          End With

          With .AddItem(New Group("[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.NetworkGroup.Title@]")).CastAs(Of Group)()
            .Height = ComponentLength.FromPercentage(100)

            With .Components
              .Add(Me.GeneralPage_NetworkGroup_FullyQualifiedDomainNameField)

              .Add(Me.GeneralPage_NetworkGroup_EnableHttpField)

              ' Toggling HTTP or HTTPS re-runs UpdateUserInterface so the matching port and
              ' certificate fields are enabled or disabled right away.
              AddHandler Me.GeneralPage_NetworkGroup_EnableHttpField.CheckedChanged, AddressOf UpdateUserInterface

              .Add(Me.GeneralPage_NetworkGroup_HttpPortField)

              .Add(Me.GeneralPage_NetworkGroup_EnableHttpsField)

              AddHandler Me.GeneralPage_NetworkGroup_EnableHttpsField.CheckedChanged, AddressOf UpdateUserInterface

              .Add(Me.GeneralPage_NetworkGroup_HttpsPortField)

              Me.GeneralPage_NetworkGroup_HttpsCertificateThumbprintField.Buttons.Add(New Button(Symbol.Certificate, "[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.NetworkGroup.HttpsCertificateThumbprintField.Button.CreateCertificate.Tooltip@]"))
              ' The button key is what the ButtonClicked handler receives as pSender, so it must
              ' match the "CreateCertificate" case below.
              Me.GeneralPage_NetworkGroup_HttpsCertificateThumbprintField.Buttons.Last().Key = "CreateCertificate"
              .Add(Me.GeneralPage_NetworkGroup_HttpsCertificateThumbprintField)

              AddHandler Me.GeneralPage_NetworkGroup_HttpsCertificateThumbprintField.ButtonClicked, Sub(pSender As String)
                                                                                                      Select Case pSender
                                                                                                        Case "CreateCertificate"
                                                                                                          ' Asks for confirmation first; creating and
                                                                                                          ' installing a certificate only runs when the dialog
                                                                                                          ' was not cancelled.
                                                                                                          Me.Page.DisplayNotificationDialog(New NotificationDialog(ServerConfigurationSheet.CreateReallyCreateCertificateNotification(), Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                                                                                                                                                                            If (Not pResult.HasBeenCancelled) Then
                                                                                                                                                                                                              Try
                                                                                                                                                                                                                ' The new thumbprint only lands in the text field;
                                                                                                                                                                                                                ' the configuration is not changed until the sheet
                                                                                                                                                                                                                ' is saved.
                                                                                                                                                                                                                GeneralPage_NetworkGroup_HttpsCertificateThumbprintField.Text = CryptographySupporter.CreateAndInstallSelfSignedCertificate()
                                                                                                                                                                                                              Catch eException As Exception
                                                                                                                                                                                                                Me.Page.DisplayNotificationDialog(New NotificationDialog(ServerConfigurationSheet.CreateExceptionCreatingCertificateNotification(eException)))

                                                                                                                                                                                                                ' Returning here keeps the success notice from
                                                                                                                                                                                                                ' appearing after a failed creation.
                                                                                                                                                                                                                Return
                                                                                                                                                                                                              End Try

                                                                                                                                                                                                              Me.Page.DisplayNotificationDialog(New NotificationDialog(ServerConfigurationSheet.CreateCertificateCreatedNotification()))
                                                                                                                                                                                                            End If
                                                                                                                                                                                                          End Sub))
                                                                                                      End Select
                                                                                                    End Sub
            End With
          End With

          With .AddItem(New Group("[@ManagementService.Ui.ServerConfigurationSheet.GeneralPage.DebuggingGroup.Title@]")).CastAs(Of Group)()
            .Height = ComponentLength.FromAbsolute(100)

            .Components.Add(Me.GeneralPage_DebuggingGroup_EnableDebugModeField)
          End With
        End With
      End If

      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ServerConfigurationSheet.ServiceEndpointsPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components
        Me.ServiceEndpointsPage_EndpointsTable.Height = ComponentLength.FromPercentage(100)
        .Add(Me.ServiceEndpointsPage_EndpointsTable)

        ' Button cells send their key ("Edit" or "Delete") as pSender and the row identifier as
        ' pData; the row's Tag holds the ServiceEndpoint set in ReloadServiceEndpointsTable.
        AddHandler Me.ServiceEndpointsPage_EndpointsTable.CellButtonClicked, Sub(pSender As String, pData As String)
                                                                               Select Case pSender
                                                                                 Case "Edit"
                                                                                   ' Opens an editor window for the existing endpoint
                                                                                   ' and redraws the table only when that window
                                                                                   ' reports changed data.
                                                                                   Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(DirectCast(Me.ServiceEndpointsPage_EndpointsTable.GetRow(pData).Tag, ServiceEndpoint),
                                                                                                                                          Sub(pResult As Window.WindowResult)
                                                                                                                                            If (pResult.HasDataBeenChanged) Then
                                                                                                                                              Me.ReloadServiceEndpointsTable()
                                                                                                                                            End If
                                                                                                                                          End Sub))
                                                                                 Case "Delete"
                                                                                   Me.Page.DisplayNotificationDialog(New NotificationDialog(Notification.CreateReallyDeleteThisItemUiNotification(), Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                                                                                                                                                                      If (Not pResult.HasBeenCancelled) Then
                                                                                                                                                                                                        ' Removes the endpoint from the entity's own
                                                                                                                                                                                                        ' collection, so the deletion takes effect with the
                                                                                                                                                                                                        ' next save of the configuration.
                                                                                                                                                                                                        Me.Entity.ServiceEndpoints.Remove(Me.ServiceEndpointsPage_EndpointsTable.GetRow(pData).Tag)

                                                                                                                                                                                                        Me.ReloadServiceEndpointsTable()
                                                                                                                                                                                                      End If
                                                                                                                                                                                                    End Sub))
                                                                               End Select
                                                                             End Sub
        .Add(Me.ServiceEndpointsPage_CreateButton)

        ' A new endpoint is added to the collection only when the creation window reports changed
        ' data; a cancelled window leaves the collection untouched.
        AddHandler Me.ServiceEndpointsPage_CreateButton.Clicked, Sub(pSender As String)
                                                                   Me.Page.DisplayWindow(ManagementService.EntityWindowManager.CreateWindow(GetType(ServiceEndpoint),
                                                                                                                          Sub(pResult As Window.WindowResult)
                                                                                                                            If (pResult.HasDataBeenChanged) Then
                                                                                                                              Me.Entity.ServiceEndpoints.Add(pResult.Entity)

                                                                                                                              Me.ReloadServiceEndpointsTable()
                                                                                                                            End If
                                                                                                                          End Sub))
                                                                 End Sub
        .Add(Me.ServiceEndpointsPage_DefaultUrlFolderField)
      End With

      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.Title@]")).Components
        With .AddItem(New Group("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.SessionsGroup.Title@]")).CastAs(Of Group)()
          .Height = ComponentLength.FromPercentage(100)

          .Components.Add(Me.AdditionalSettingsPage_SessionsGroup_SessionTimeoutField)
        End With

        With .AddItem(New Group("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.LocalizationGroup.Title@]")).CastAs(Of Group)()
          .Height = ComponentLength.FromPercentage(100)

          .Components.Add(Me.AdditionalSettingsPage_LocalizationGroup_DefaultCultureField)
        End With

        With .AddItem(New Group("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.EMailingGroup.Title@]")).CastAs(Of Group)()
          .Height = ComponentLength.FromPercentage(100)

          .Components.Add(Me.AdditionalSettingsPage_EMailingGroup_DefaultEMailServerField)
        End With

        With .AddItem(New Group("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.RepositoryGroup.Title@]")).CastAs(Of Group)()
          .Height = ComponentLength.FromPercentage(100)

          .Components.Add(Me.AdditionalSettingsPage_RepositoryGroup_CleanUpHourField)
        End With

        With .AddItem(New Group("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.ExecutionEngineGroup.Title@]")).CastAs(Of Group)()
          .Height = ComponentLength.FromPercentage(100)

          .Components.Add(Me.AdditionalSettingsPage_ExecutionEngineGroup_ParallelExecutionsField)
        End With

        With .AddItem(New Group("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.LibraryGroup.Title@]")).CastAs(Of Group)()
          ' Fixed height for the two library controls: the checkbox and the age field it enables.
          .Height = ComponentLength.FromAbsolute(120)

          With .Components
            .Add(Me.AdditionalSettingsPage_LibraryGroup_ActivateDefaultTimeBasedLibraryReportDocumentExpirationField)

            ' Keeps the age field's Enabled state tied to the checkbox on every change.
            AddHandler Me.AdditionalSettingsPage_LibraryGroup_ActivateDefaultTimeBasedLibraryReportDocumentExpirationField.CheckedChanged,
                       Sub()
                         Me.AdditionalSettingsPage_LibraryGroup_DefaultMaximumLibraryReportDocumentAgeField.Enabled =
                                                                     Me.AdditionalSettingsPage_LibraryGroup_ActivateDefaultTimeBasedLibraryReportDocumentExpirationField.Checked
                       End Sub

            Me.AdditionalSettingsPage_LibraryGroup_DefaultMaximumLibraryReportDocumentAgeField.Enabled = False
            .Add(Me.AdditionalSettingsPage_LibraryGroup_DefaultMaximumLibraryReportDocumentAgeField)
          End With
        End With

        With .AddItem(New Group("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.QlikSenseConnectionGroup.Title@]")).CastAs(Of Group)()
          .Height = ComponentLength.FromPercentage(100)

          .Components.Add(Me.AdditionalSettingsPage_QlikSenseConnectionGroup_TimeoutFld)
        End With

        With .AddItem(New Group("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.ExtensionGroup.Title@]")).CastAs(Of Group)()
          .Height = ComponentLength.FromPercentage(100)

          ' The titles are localized here because they are spliced into the HTML string below
          ' rather than passed as localization keys.
          Dim reportRequesterTitle As String = ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.ExtensionGroup.ReportRequester.Title@]")
          Dim taskExecutorTitle As String = ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.ExtensionGroup.TaskExecutor.Title@]")
          Dim visualizationExporterTitle As String = ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.ExtensionGroup.VisualizationExporter.Title@]")
          Dim selfServiceTitle As String = ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.ExtensionGroup.SelfService.Title@]")
          Dim extensionPackageTitle As String = ServiceRequestContext.LanguageDictionary.Localize("[@ManagementService.Ui.ServerConfigurationSheet.AdditionalSettingsPage.ExtensionGroup.ExtensionPackage.Title@]")

          ' The runtime's version caption is used both as the download folder and in each archive
          ' name, so the links point to packages matching the running server.
          Dim version As String = RuntimeContext.VersionCaption
          Dim baseUrl As String = $"https://downloads.example/releases/{version}/"

          ' Builds one line of five links separated by " - ", one for each downloadable component
          ' package.
          Dim downloads As String = $"<a href='{baseUrl}QuabeTor.ReportRequester-{version}.zip'>{reportRequesterTitle}</a> - " &
                                    $"<a href='{baseUrl}QuabeTor.TaskExecutor-{version}.zip'>{taskExecutorTitle}</a> - " &
                                    $"<a href='{baseUrl}QuabeTor.VisualizationExporter-{version}.zip'>{visualizationExporterTitle}</a> - " &
                                    $"<a href='{baseUrl}QuabeTor.SelfService-{version}.zip'>{selfServiceTitle}</a> - " &
                                    $"<a href='{baseUrl}QuabeTor.Extensions-{version}.zip'>{extensionPackageTitle}</a>"

          .Components.Add(New TextLiteral(downloads))
        End With
      End With

      ' Selects the first added page; on a restricted SaaS edition that is the service endpoints
      ' page, because the General page was skipped.
      Me.SelectedPage = Me.Pages.First()
    End Sub

    ''' <summary>
    ''' Fixed window size of 800 by 930 units for the sheet.
    ''' </summary>
    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(800)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(930)
    End Function

    ''' <summary>
    ''' Fills the two drop-downs whose choices come from outside the entity; their items must exist
    ''' before LoadEntityIntoUserInterface selects by tag.
    ''' </summary>
    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      Dim cultureDropDown As DropDownField = Me.AdditionalSettingsPage_LocalizationGroup_DefaultCultureField
      With cultureDropDown
        ' Clearing first keeps repeated loads from duplicating the culture list.
        .Items.Clear()

        For Each culture As CultureInfo In RuntimeContext.GetCultures()
          ' Each item uses the culture's LCID as value and the CultureInfo itself as tag, which
          ' WriteEntityFromUserInterface reads back with GetSelectedTag.
          .Items.Add(New DropDownInput.DropDownItem(culture.LCID, culture.DisplayName, culture))
        Next
      End With

      ' Preselects the runtime's current culture; LoadEntityIntoUserInterface later overrides this
      ' with the entity's default culture.
      cultureDropDown.SelectItemByValue(RuntimeContext.GetCurrentCulture().LCID)

      Dim defaultEMailServerDropDown As DropDownField = Me.AdditionalSettingsPage_EMailingGroup_DefaultEMailServerField
      With defaultEMailServerDropDown
        .Items.Clear()
        ' A leading "None" entry with an empty value and no tag object lets the user choose no
        ' default mail server.
        .Items.Add(New DropDownInput.DropDownItem(String.Empty, ServiceRequestContext.LanguageDictionary.Localize("[@Core.Phrase.Selection.None@]")))

        ' Mail servers from the repository, sorted by name, each keyed by its Id text and tagged
        ' with the entity for selection by tag.
        For Each mailServer As EMailServer In RuntimeContext.Repository.QueryEntities(Of EMailServer)().Select(Function(qEMailServer) qEMailServer).OrderBy(Function(qEMailServer) qEMailServer.Name)
          .Items.Add(New DropDownInput.DropDownItem(mailServer.Id.ToString(), mailServer.Name, mailServer))
        Next
      End With
    End Sub

    ''' <summary>
    ''' Rebuilds the endpoint table from scratch out of Me.Entity.ServiceEndpoints, sorted by URL
    ''' folder, tagging each row with its endpoint so the Edit and Delete handlers can find it.
    ''' </summary>
    Private Sub ReloadServiceEndpointsTable()
      With Me.ServiceEndpointsPage_EndpointsTable.Rows
        .Clear()

        For Each endpoint As ServiceEndpoint In Me.Entity.ServiceEndpoints.Select(Function(qEndpoint) qEndpoint).OrderBy(Function(qEndpoint) qEndpoint.UrlFolder)
          ' Endpoints of the "MetricsService" type are shown only while a SaaS edition
          ' administrator is logged on; hidden ones stay in the entity's collection and are kept
          ' on save.
          If (endpoint.ServiceTypeName <> "MetricsService" Or EditionSupporter.IsSaasEditionAdminLoggedOn()) Then
            .AddItem(New Table.TableRow(endpoint)).Cells.AddItems(New Table.TableCell() {New Table.TableTextCell(endpoint.UrlFolder),
                                                                                         New Table.TableTextCell(ServiceModel.GetAttribute(endpoint.ServiceTypeName).DisplayName),
                                                                                         New Table.TableTextCell(LocalizationSupporter.GetEnumValueCaption(endpoint.AuthenticationMethod).GetLocalizedText()),
                                                                                         New Table.TableButtonCell("Edit", Symbol.Edit, "[@ManagementService.Ui.ServerConfigurationSheet.ServiceEndpointsPage.EndpointsTable.EditButton.Tooltip@]"),
                                                                                         New Table.TableButtonCell("Delete", Symbol.Delete, "[@ManagementService.Ui.ServerConfigurationSheet.ServiceEndpointsPage.EndpointsTable.DeleteButton.Tooltip@]")})
          End If
        Next
      End With
    End Sub

    ''' <summary>
    ''' Copies every entity value into its field; the table is rebuilt rather than bound, since
    ''' endpoints live only in the entity's collection.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()
      Me.GeneralPage_AuthenticationGroup_CredentialsEditor.Entity = Me.Entity.Credentials

      Me.GeneralPage_NetworkGroup_FullyQualifiedDomainNameField.Text = Me.Entity.FullyQualifiedDomainName
      Me.GeneralPage_NetworkGroup_EnableHttpField.Checked = Me.Entity.EnableHttp
      Me.GeneralPage_NetworkGroup_HttpPortField.Value = Me.Entity.HttpPort
      Me.GeneralPage_NetworkGroup_EnableHttpsField.Checked = Me.Entity.EnableHttps
      Me.GeneralPage_NetworkGroup_HttpsPortField.Value = Me.Entity.HttpsPort
      Me.GeneralPage_NetworkGroup_HttpsCertificateThumbprintField.Text = Me.Entity.HttpsCertificateThumbprint

      Me.GeneralPage_DebuggingGroup_EnableDebugModeField.Checked = Me.Entity.EnableDebugMode

      Me.ReloadServiceEndpointsTable()
      Me.ServiceEndpointsPage_DefaultUrlFolderField.Text = Me.Entity.DefaultUrlFolder

      ' CInt rounds half to even, so a stored timeout of 30.5 minutes shows as 30 and 31.5 as 32.
      Me.AdditionalSettingsPage_SessionsGroup_SessionTimeoutField.Value = CInt(Me.Entity.SessionTimeout.TotalMinutes)
      ' Selection by tag only finds items created in LoadSupportingData; a value with no matching
      ' item leaves the selection as the drop-down decides.
      Me.AdditionalSettingsPage_LocalizationGroup_DefaultCultureField.SelectItemByTag(Me.Entity.DefaultCulture)
      Me.AdditionalSettingsPage_EMailingGroup_DefaultEMailServerField.SelectItemByTag(Me.Entity.DefaultEMailServer)
      Me.AdditionalSettingsPage_RepositoryGroup_CleanUpHourField.Value = Entity.RepositoryCleanUpHour

      Me.AdditionalSettingsPage_ExecutionEngineGroup_ParallelExecutionsField.Value = Me.Entity.NumberOfExecutors

      Me.AdditionalSettingsPage_LibraryGroup_ActivateDefaultTimeBasedLibraryReportDocumentExpirationField.Checked = Me.Entity.ActivateDefaultTimeBasedLibraryReportDocumentExpiration
      ' Set regardless of the checkbox, so the age is kept even while the field is disabled.
      Me.AdditionalSettingsPage_LibraryGroup_DefaultMaximumLibraryReportDocumentAgeField.Value = Me.Entity.DefaultMaximumLibraryReportDocumentAge

      ' Same rounding as the session timeout: the TimeSpan is shown as whole minutes.
      Me.AdditionalSettingsPage_QlikSenseConnectionGroup_TimeoutFld.Value = CInt(Me.Entity.QlikSenseConnectionTimeOut.TotalMinutes)
    End Sub

    ''' <summary>
    ''' Reverse of LoadEntityIntoUserInterface, converting field values back into the entity's
    ''' types: Short ports, TimeSpan timeouts and tagged objects from the drop-downs.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()
      Me.Entity.Credentials = Me.GeneralPage_AuthenticationGroup_CredentialsEditor.GetEntity()

      Me.Entity.FullyQualifiedDomainName = Me.GeneralPage_NetworkGroup_FullyQualifiedDomainNameField.Text
      Me.Entity.EnableHttp = Me.GeneralPage_NetworkGroup_EnableHttpField.Checked
      ' The 1..32000 field range keeps this conversion within Short.
      Me.Entity.HttpPort = CShort(Me.GeneralPage_NetworkGroup_HttpPortField.Value)
      Me.Entity.EnableHttps = Me.GeneralPage_NetworkGroup_EnableHttpsField.Checked
      Me.Entity.HttpsPort = CShort(Me.GeneralPage_NetworkGroup_HttpsPortField.Value)
      ' The typed thumbprint is passed through GetValidThumbprint before storing, rather than
      ' copied verbatim.
      Me.Entity.HttpsCertificateThumbprint = CryptographySupporter.GetValidThumbprint(Me.GeneralPage_NetworkGroup_HttpsCertificateThumbprintField.Text)

      Me.Entity.EnableDebugMode = Me.GeneralPage_DebuggingGroup_EnableDebugModeField.Checked

      Me.Entity.DefaultUrlFolder = Me.ServiceEndpointsPage_DefaultUrlFolderField.Text

      Me.Entity.SessionTimeout = TimeSpan.FromMinutes(Me.AdditionalSettingsPage_SessionsGroup_SessionTimeoutField.Value)
      Me.Entity.DefaultCulture = Me.AdditionalSettingsPage_LocalizationGroup_DefaultCultureField.GetSelectedTag(Of CultureInfo)()
      Me.Entity.DefaultEMailServer = Me.AdditionalSettingsPage_EMailingGroup_DefaultEMailServerField.GetSelectedTag(Of EMailServer)()
      Me.Entity.RepositoryCleanUpHour = Me.AdditionalSettingsPage_RepositoryGroup_CleanUpHourField.Value
      ' The license-based upper bound of the field keeps this value small enough for a Short.
      Me.Entity.NumberOfExecutors = CShort(Me.AdditionalSettingsPage_ExecutionEngineGroup_ParallelExecutionsField.Value)

      Me.Entity.ActivateDefaultTimeBasedLibraryReportDocumentExpiration = Me.AdditionalSettingsPage_LibraryGroup_ActivateDefaultTimeBasedLibraryReportDocumentExpirationField.Checked
      Me.Entity.DefaultMaximumLibraryReportDocumentAge = Me.AdditionalSettingsPage_LibraryGroup_DefaultMaximumLibraryReportDocumentAgeField.Value

      Me.Entity.QlikSenseConnectionTimeOut = TimeSpan.FromMinutes(Me.AdditionalSettingsPage_QlikSenseConnectionGroup_TimeoutFld.Value)
    End Sub

    ''' <summary>
    ''' Rejects the save when the base check fails or the service account cannot be validated, and
    ''' on success rewrites the username to the account's full name.
    ''' </summary>
    Protected Overrides Function BeforeSave() As Boolean
      If (Not MyBase.BeforeSave()) Then Return False

      Dim serviceAccount As WindowsAccount = Nothing
      ' A WindowsAccount is created only for a well-formed name, so serviceAccount stays Nothing
      ' otherwise.
      If (WindowsAccount.ValidateName(Me.Entity.Credentials.Username)) Then serviceAccount = New WindowsAccount(Me.Entity.Credentials.Username, Me.Entity.Credentials.Password.PlainText)
      ' OrElse stops at the first test when the name is malformed, so ValidateCredentials is never
      ' called on a Nothing account.
      If (Not WindowsAccount.ValidateName(Me.Entity.Credentials.Username) OrElse Not serviceAccount.ValidateCredentials()) Then
        Me.Page.DisplayNotificationDialog(New NotificationDialog(CreateServiceAccountCredentialsInvalidUiNotification()))

        Return False
      Else
        ' Stores the account's full name, so a short name typed by the user is saved in its
        ' complete form.
        Me.Entity.Credentials.Username = serviceAccount.GetFullName()

        ' Fills a new Credentials object from the editor's current values with the full name and
        ' sets it back, so the editor shows the normalized username and returns it from later
        ' GetEntity calls.
        Dim newCredentialsItem As New Credentials
        With Me.GeneralPage_AuthenticationGroup_CredentialsEditor.GetEntity()
          newCredentialsItem.Type = .Type
          newCredentialsItem.Username = serviceAccount.GetFullName()
          newCredentialsItem.Password = .Password
        End With

        Me.GeneralPage_AuthenticationGroup_CredentialsEditor.Entity = newCredentialsItem
      End If

      Return True
    End Function

    ''' <summary>
    ''' Compares the stored record before and after the save to choose the follow-up work: account
    ''' updates, SSL binding changes, and a runtime or services restart.
    ''' </summary>
    Protected Overrides Sub AfterEntityPersistence(pOriginalEntity As ServerConfiguration, pCurrentEntity As ServerConfiguration)
      MyBase.AfterEntityPersistence(pOriginalEntity, pCurrentEntity)

      Dim restartNotification As Notification = Nothing
      Dim credentialsChanged As Boolean = False, configurationChanged As Boolean = False
      Dim httpsDisabled As Boolean = False, httpsEnabled As Boolean = False

      ' Collects readable reasons; any entry here means the whole runtime restarts, with the
      ' reasons passed to RestartRuntime.
      Dim changes As New List(Of String)

      If (pOriginalEntity.Credentials.Password.PlainText <> pCurrentEntity.Credentials.Password.PlainText) Then changes.Add("Password change")
      If (pOriginalEntity.Credentials.Username <> pCurrentEntity.Credentials.Username) Then changes.Add($"Username change ('{pOriginalEntity.Credentials.Username}'->'{pCurrentEntity.Credentials.Username}'")
      ' Domain name, protocol switches, ports, certificate and endpoint changes only set
      ' configurationChanged, which restarts the services rather than the runtime.
      If (pOriginalEntity.FullyQualifiedDomainName <> pCurrentEntity.FullyQualifiedDomainName) Then configurationChanged = True
      If (pOriginalEntity.EnableHttp <> pCurrentEntity.EnableHttp OrElse
          pOriginalEntity.EnableHttps <> pCurrentEntity.EnableHttps) Then configurationChanged = True
      ' Port and thumbprint changes matter only when the protocol stays enabled on both sides;
      ' turning it on or off is already caught above.
      If (pOriginalEntity.EnableHttp AndAlso pCurrentEntity.EnableHttp AndAlso pOriginalEntity.HttpPort <> pCurrentEntity.HttpPort) Then configurationChanged = True
      If (pOriginalEntity.EnableHttps AndAlso pCurrentEntity.EnableHttps AndAlso pOriginalEntity.HttpsPort <> pCurrentEntity.HttpsPort) Then configurationChanged = True
      If (pOriginalEntity.EnableHttps AndAlso pCurrentEntity.EnableHttps AndAlso pOriginalEntity.HttpsCertificateThumbprint <> pCurrentEntity.HttpsCertificateThumbprint) Then configurationChanged = True
      ' Endpoint changes are detected by comparing a hash of the endpoint collection instead of
      ' walking both lists.
      If (pOriginalEntity.GetServiceEndpointsHash() <> pCurrentEntity.GetServiceEndpointsHash()) Then configurationChanged = True
      ' Username or password changes also require pushing the new account to the DCOM identity and
      ' the service logon below.
      If (pOriginalEntity.Credentials.Username <> pCurrentEntity.Credentials.Username OrElse
          pOriginalEntity.Credentials.Password.PlainText <> pCurrentEntity.Credentials.Password.PlainText) Then credentialsChanged = True
      If (pOriginalEntity.EnableHttps AndAlso Not pCurrentEntity.EnableHttps) Then httpsDisabled = True
      If (Not pOriginalEntity.EnableHttps AndAlso pCurrentEntity.EnableHttps) Then httpsEnabled = True
      ' A changed HTTPS port while HTTPS stays on sets both flags, so the old binding is removed
      ' and a new one added; for example 443 to 8443 disables 443 with the old thumbprint, then
      ' enables 8443 with the new one.
      If (pOriginalEntity.EnableHttps AndAlso pCurrentEntity.EnableHttps AndAlso pOriginalEntity.HttpsPort <> pCurrentEntity.HttpsPort) Then
        httpsDisabled = True
        httpsEnabled = True
      End If
      ' A new certificate on an unchanged port goes the same way: the binding is removed and
      ' re-added with the new thumbprint.
      If (pOriginalEntity.EnableHttps AndAlso pCurrentEntity.EnableHttps AndAlso pOriginalEntity.HttpsCertificateThumbprint <> pCurrentEntity.HttpsCertificateThumbprint) Then
        httpsDisabled = True
        httpsEnabled = True
      End If

      If (pOriginalEntity.EnableDebugMode <> pCurrentEntity.EnableDebugMode) Then changes.Add($"Debug mode toggled to '{pCurrentEntity.EnableDebugMode}'")

      ' Runtime restart wins over services restart: when both kinds of change exist, the runtime
      ' notice is shown and only the runtime restarts.
      If (changes.Any() OrElse configurationChanged) Then
        If (changes.Any()) Then
          restartNotification = CreateRuntimeRestartRequiredNotification()
        Else
          restartNotification = CreateServicesRestartRequiredNotification()
        End If

        Me.Page.DisplayNotificationDialog(New NotificationDialog(restartNotification, Sub(pResult As NotificationDialog.NotificationDialogResult)
                                                                                        ' The follow-up actions run inside the dialog
                                                                                        ' callback, so nothing happens until the user closes
                                                                                        ' the restart notice.
                                                                                        If (credentialsChanged) Then
                                                                                          ' The new account is applied both as the document
                                                                                          ' connector's DCOM identity and as the Windows
                                                                                          ' service's logon credentials.
                                                                                          QlikViewDocumentConnector.SetDComIdentity(pCurrentEntity.Credentials.Username, pCurrentEntity.Credentials.Password.PlainText)
                                                                                          WindowsSupporter.SetServiceLogonCredentials("Mail & Deploy", pCurrentEntity.Credentials.Username, pCurrentEntity.Credentials.Password.PlainText)
                                                                                        End If

                                                                                        ' Disabling runs before enabling so that, with the
                                                                                        ' same port and a new certificate, the old binding
                                                                                        ' is gone before the new one is made; disabling uses
                                                                                        ' the original port and thumbprint.
                                                                                        If (httpsDisabled) Then RuntimeContext.DisableSslConfiguration(pOriginalEntity.HttpsPort, pOriginalEntity.HttpsCertificateThumbprint)
                                                                                        If (httpsEnabled) Then RuntimeContext.EnableSslConfiguration(pCurrentEntity.HttpsPort, pCurrentEntity.HttpsCertificateThumbprint)

                                                                                        If (changes.Any()) Then
                                                                                          ' The collected reasons are joined with commas, e.g.
                                                                                          ' "Password change,Debug mode toggled to 'True'".
                                                                                          RuntimeContext.RestartRuntime(String.Join(",", changes))
                                                                                        ElseIf (configurationChanged) Then
                                                                                          RuntimeContext.RestartServices()
                                                                                        End If
                                                                                      End Sub))
      End If
    End Sub

    ''' <summary>
    ''' Syncs the enabled state of the network fields with their checkboxes; it is wired to both
    ''' protocol checkboxes' CheckedChanged events.
    ''' </summary>
    Protected Overrides Sub UpdateUserInterface()
      MyBase.UpdateUserInterface()

      Me.GeneralPage_NetworkGroup_HttpPortField.Enabled = Me.GeneralPage_NetworkGroup_EnableHttpField.Checked
      Me.GeneralPage_NetworkGroup_HttpsPortField.Enabled = Me.GeneralPage_NetworkGroup_EnableHttpsField.Checked
      ' The certificate field follows the HTTPS checkbox, just like the HTTPS port.
      Me.GeneralPage_NetworkGroup_HttpsCertificateThumbprintField.Enabled = Me.GeneralPage_NetworkGroup_EnableHttpsField.Checked
    End Sub

    ''' <summary>
    ''' The factories below build notifications from localization keys; Exception, Warning and
    ''' Question set the kind of dialog shown.
    ''' </summary>
    Private Shared Function CreateServiceAccountCredentialsInvalidUiNotification() As Notification
      Return New Notification(Notification.NotificationType.Exception, "ManagementService.Ui.ServerConfigurationSheet.Notification.ServiceAccountCredentialsInvalid")
    End Function

    Private Shared Function CreateServiceAccountNotLocalAdministratorUiNotification() As Notification
      Return New Notification(Notification.NotificationType.Exception, "ManagementService.Ui.ServerConfigurationSheet.Notification.ServiceAccountNotLocalAdministrator")
    End Function

    ''' <summary>
    ''' Used when only configuration settings changed, which restarts the services.
    ''' </summary>
    Private Shared Function CreateServicesRestartRequiredNotification() As Notification
      Return New Notification(Notification.NotificationType.Warning, "ManagementService.Ui.ServerConfigurationSheet.Notification.ServicesRestartRequired")
    End Function

    ''' <summary>
    ''' Used when any entry was added to the changes list in AfterEntityPersistence, which restarts
    ''' the whole runtime.
    ''' </summary>
    Private Shared Function CreateRuntimeRestartRequiredNotification() As Notification
      Return New Notification(Notification.NotificationType.Warning, "ManagementService.Ui.ServerConfigurationSheet.Notification.RuntimeRestartRequired")
    End Function

    ''' <summary>
    ''' Question shown before creating the self-signed certificate; the creation goes ahead only
    ''' when it is not cancelled.
    ''' </summary>
    Private Shared Function CreateReallyCreateCertificateNotification() As Notification
      Return New Notification(Notification.NotificationType.Question, "ManagementService.Ui.ServerConfigurationSheet.Notification.ReallyCreateCertificate")
    End Function

    ''' <summary>
    ''' Adds the exception's message and stack trace to the notification, with an empty set of
    ''' localizable arguments.
    ''' </summary>
    Private Shared Function CreateExceptionCreatingCertificateNotification(pException As Exception) As Notification
      Return New Notification(Notification.NotificationType.Exception, "ManagementService.Ui.ServerConfigurationSheet.Notification.ExceptionWhenCreatingCertificate", New LocalizableString() {}, pException.Message, NotificationSupporter.GetStackTrace(pException))
    End Function

    ''' <summary>
    ''' Shown after a successful creation, while the new thumbprint waits in the field until the
    ''' sheet is saved.
    ''' </summary>
    Private Shared Function CreateCertificateCreatedNotification() As Notification
      Return New Notification(Notification.NotificationType.Warning, "ManagementService.Ui.ServerConfigurationSheet.Notification.CertificateCreated")
    End Function
  End Class
End Namespace
