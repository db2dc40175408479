' Builds the editing sheet for a Power BI datasource, which offers two ways to connect: a raw
' connection string, or Azure service principal credentials plus a chosen workspace and dataset.
' The authentication type drop-down decides which input fields are visible, and
' WriteEntityFromUserInterface writes only the fields of that type into the entity. Workspace and
' dataset pairs are fetched live through PowerBiHelper and stored in the catalog drop-down as one
' tag joined by "☼". GetSelectedWorkspaceAndDataset splits that tag back into its two parts for
' saving and for the connection test. The test builds a throwaway connector from the current field
' values and counts as successful only when the connector reports at least one field name.
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Connectors.PowerBi
Imports QuabeTor.Server.Connectors.Sql.PowerBiConnector

Namespace Services.Management.Ui
  Friend Class PowerBiDatasourceSheet
    Inherits DatasourceSheet(Of PowerBiDatasource)

#Region "UI"

#Region "Controls"

#Region "General page"

    ''' <summary>
    ''' The connection string field is made multiline and 80% high in InitializeUi, and it is shown
    ''' only for the ConnectionString authentication type.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ConnectionStringField As New TextField("[@ManagementService.Ui.PowerBiDatasourceSheet.ConnectionStringField.Title@]")
    Private ReadOnly Property GeneralPage_ClientIdField As New TextField("[@ManagementService.Ui.PowerBiDatasourceSheet.ClientIdField.Title@]")
    Private ReadOnly Property GeneralPage_TenantIdField As New TextField("[@ManagementService.Ui.PowerBiDatasourceSheet.TenantIdField.Title@]")
    ''' <summary>
    ''' Text is obscured in InitializeUi; the value is saved as an EncryptedString and decrypted
    ''' through PlainText on load.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ClientSecretField As New TextField("[@ManagementService.Ui.PowerBiDatasourceSheet.ClientSecret.Title@]")
    ''' <summary>
    ''' Each item's tag has the form "Workspace☼Dataset", for example "Sales☼Orders", and its
    ''' caption has the form "Sales\Orders"; the list is filled only by
    ''' ReloadCatalogsAndConfigureSelected.
    ''' </summary>
    Private ReadOnly Property GeneralPage_CatalogField As New DropDownField("[@ManagementService.Ui.PowerBiDatasourceSheet.CatalogField.Title@]")
    Private ReadOnly Property GeneralPage_RefreshCatalogsButton As New Button(Symbol.Refresh, "[@ManagementService.Ui.PowerBiDatasourceSheet.RefreshCatalogsButton.Tooltip@]")
    Private ReadOnly Property GeneralPage_AuthenticationTypeField As New DropDownField("[@ManagementService.Ui.PowerBiDatasourceSheet.AuthenticationTypeField.Title@]")


#End Region

#Region "Buttons"

    Private ReadOnly Property TestConnectionButton As New Button(Symbol.Test, "[@ManagementService.Ui.PowerBiDatasourceSheet.TestConnectionButton.Caption@]", "[@ManagementService.Ui.PowerBiDatasourceSheet.TestConnectionButton.Tooltip@]")

#End Region

#End Region

    Friend Sub New(pDatasource As PowerBiDatasource)
      MyBase.New(pDatasource)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' Requires that the base sheet has already built a Group as the last component of the first
      ' page; the cast fails otherwise, so MyBase.InitializeUi must run first.
      Dim lConnectionsGroupComponentCollection = Pages.First.Components.Last.CastAs(Of Group).Components

      lConnectionsGroupComponentCollection.Add(GeneralPage_AuthenticationTypeField)
      AddHandler GeneralPage_AuthenticationTypeField.SelectionChanged, Sub()
                                                                         ' With nothing selected the tag falls back to
                                                                         ' ConnectionString, so only the connection string
                                                                         ' field shows; the service principal type shows the
                                                                         ' credentials and catalog instead.
                                                                         Select Case GeneralPage_AuthenticationTypeField.GetSelectedTag(Of PowerBiDatasource.PowerBiAuthenticationType)(PowerBiDatasource.PowerBiAuthenticationType.ConnectionString)
                                                                           Case PowerBiDatasource.PowerBiAuthenticationType.ConnectionString
                                                                             GeneralPage_ConnectionStringField.Visible = True
                                                                             GeneralPage_ClientIdField.Visible = False
                                                                             GeneralPage_ClientSecretField.Visible = False
                                                                             GeneralPage_TenantIdField.Visible = False
                                                                             GeneralPage_CatalogField.Visible = False
                                                                           Case PowerBiDatasource.PowerBiAuthenticationType.AzureServicePrincipal
                                                                             GeneralPage_ConnectionStringField.Visible = False
                                                                             GeneralPage_ClientIdField.Visible = True
                                                                             GeneralPage_ClientSecretField.Visible = True
                                                                             GeneralPage_TenantIdField.Visible = True
                                                                             GeneralPage_CatalogField.Visible = True
                                                                           Case Else
                                                                             Throw New Exception($"Authentication type '{Entity.AuthenticationType}' not supported.")
                                                                         End Select
                                                                       End Sub

      With GeneralPage_ConnectionStringField
        .Multiline = True
        .Height = ComponentLength.FromPercentage(80)
      End With

      lConnectionsGroupComponentCollection.Add(GeneralPage_ConnectionStringField)
      lConnectionsGroupComponentCollection.Add(GeneralPage_TenantIdField)
      lConnectionsGroupComponentCollection.Add(GeneralPage_ClientIdField)
      lConnectionsGroupComponentCollection.Add(GeneralPage_ClientSecretField)

      With GeneralPage_ClientSecretField
        .ObscureText = True
      End With

      ' The refresh button sits inside the catalog drop-down, and clicking it raises the
      ' drop-down's ButtonClicked event below.
      GeneralPage_CatalogField.Buttons.AddItem(GeneralPage_RefreshCatalogsButton)

      lConnectionsGroupComponentCollection.Add(GeneralPage_CatalogField)
      ' A failed reload, for example from bad credentials, is shown as an exception notification
      ' instead of escaping the UI event.
      AddHandler GeneralPage_CatalogField.ButtonClicked, Sub()
                                                           Try
                                                             ReloadCatalogsAndConfigureSelected()
                                                           Catch ex As Exception
                                                             Page.DisplayNotificationDialog(New NotificationDialog(CreateExceptionWhenConnectingUiNotification(ex)))
                                                           End Try
                                                         End Sub

      lConnectionsGroupComponentCollection.Add(TestConnectionButton)
      AddHandler TestConnectionButton.Clicked, Sub()
                                                 Try
                                                   ' The connector is built from a new, empty
                                                   ' PowerBiDatasource, so testing never changes the
                                                   ' edited Entity.
                                                   Dim lConnector As PowerBiConnector = Nothing
                                                   Dim lType = GeneralPage_AuthenticationTypeField.GetSelectedTag(Of PowerBiDatasource.PowerBiAuthenticationType)(PowerBiDatasource.PowerBiAuthenticationType.ConnectionString)

                                                   Select Case lType
                                                     Case PowerBiDatasource.PowerBiAuthenticationType.ConnectionString
                                                       ' The string is validated first, so malformed input
                                                       ' fails with the helper's exception before any
                                                       ' connector is created.
                                                       PowerBiConnectionStringHelper.ValidateConnectionString(GeneralPage_ConnectionStringField.Text)

                                                       lConnector = PowerBiConnector.FromMadConnectionString(New PowerBiDatasource, GeneralPage_ConnectionStringField.Text)
                                                     Case PowerBiDatasource.PowerBiAuthenticationType.AzureServicePrincipal
                                                       ' With no catalog selected the test still runs,
                                                       ' passing empty workspace and dataset names.
                                                       Dim workspaceAndDataset = GetSelectedWorkspaceAndDataset()
                                                       If workspaceAndDataset IsNot Nothing Then
                                                         lConnector = PowerBiConnector.FromAzureServicePrincipalDetails(New PowerBiDatasource, GeneralPage_TenantIdField.Text, GeneralPage_ClientIdField.Text, GeneralPage_ClientSecretField.Text, workspaceAndDataset.Item1, workspaceAndDataset.Item2)
                                                       Else
                                                         lConnector = PowerBiConnector.FromAzureServicePrincipalDetails(New PowerBiDatasource, GeneralPage_TenantIdField.Text, GeneralPage_ClientIdField.Text, GeneralPage_ClientSecretField.Text, "", "")
                                                       End If

                                                     Case Else
                                                       Throw New Exception($"Unsupported {NameOf(PowerBiDatasource.PowerBiAuthenticationType)} '{lType}'")
                                                   End Select

                                                   ' A connection counts as working only if it yields
                                                   ' at least one field name; zero fields is turned
                                                   ' into an exception and reported as a failure.
                                                   If lConnector.GetFieldNames.Count = 0 Then
                                                     Throw New Exception("No fields returned.")
                                                   End If

                                                 Catch ex As Exception
                                                   Page.DisplayNotificationDialog(New NotificationDialog(CreateExceptionWhenConnectingUiNotification(ex), Nothing, Nothing, Nothing))
                                                   ' Exits so that the success notification below is
                                                   ' shown only when no step in the Try block threw.
                                                   Exit Sub
                                                 End Try

                                                 Page.DisplayNotificationDialog(New NotificationDialog(CreateConnectionSuccessfulUiNotification(), Nothing, Nothing, Nothing))
                                               End Sub

    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(700)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(735)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      ' Must run before LoadEntityIntoUserInterface, because SelectItemByTag there can only match
      ' enum items that already exist.
      GeneralPage_AuthenticationTypeField.PopulateEnumValues(Of PowerBiDatasource.PowerBiAuthenticationType)()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' The text fields are filled before the catalog reload below because the reload reads its
      ' credentials from those fields.
      GeneralPage_AuthenticationTypeField.SelectItemByTag(Entity.AuthenticationType)
      GeneralPage_ConnectionStringField.Text = Entity.ConnectionString.PlainText
      GeneralPage_TenantIdField.Text = Entity.TenantId
      GeneralPage_ClientIdField.Text = Entity.ClientId
      GeneralPage_ClientSecretField.Text = Entity.ClientSecret.PlainText
      ' Loading the catalogs contacts the service, so a failure here still lets the sheet open
      ' with an empty or unchanged catalog list.
      Try
        ReloadCatalogsAndConfigureSelected()
      Catch ex As Exception
        'We silently ignore the exception here
      End Try

    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' A missing selection is saved as ConnectionString, the same fallback used when fields are
      ' shown and when the connection is tested.
      Entity.AuthenticationType = GeneralPage_AuthenticationTypeField.GetSelectedTag(Of PowerBiDatasource.PowerBiAuthenticationType)(PowerBiDatasource.PowerBiAuthenticationType.ConnectionString)

      Select Case Entity.AuthenticationType
        ' Only the fields of the chosen type are written; the other type's values keep whatever
        ' the entity held before.
        Case PowerBiDatasource.PowerBiAuthenticationType.ConnectionString
          Entity.ConnectionString = EncryptedString.FromPlainText(GeneralPage_ConnectionStringField.Text)
        Case PowerBiDatasource.PowerBiAuthenticationType.AzureServicePrincipal
          Entity.TenantId = GeneralPage_TenantIdField.Text
          Entity.ClientId = GeneralPage_ClientIdField.Text
          Entity.ClientSecret = EncryptedString.FromPlainText(GeneralPage_ClientSecretField.Text)

          Dim workspaceAndDataset = GetSelectedWorkspaceAndDataset()

          ' With no catalog selected, the entity keeps its previous workspace and dataset names
          ' instead of having them cleared.
          If workspaceAndDataset IsNot Nothing Then
            Entity.WorkspaceName = workspaceAndDataset.Item1
            Entity.DatasetName = workspaceAndDataset.Item2
          End If
        Case Else
          Throw New Exception($"Authentication type '{Entity.AuthenticationType}' not supported.")
      End Select
    End Sub
    ''' <summary>
    ''' Returns Nothing when no catalog is selected; otherwise it splits a tag such as
    ''' "Sales☼Orders" into ("Sales", "Orders"), the reverse of how
    ''' ReloadCatalogsAndConfigureSelected builds the tag.
    ''' </summary>
    Private Function GetSelectedWorkspaceAndDataset() As Tuple(Of String, String)
      Dim selectedCatalog = GeneralPage_CatalogField.GetSelectedTag(Of String)(Nothing)
      If Not String.IsNullOrEmpty(selectedCatalog) Then
        Dim workspaceAndDataset = selectedCatalog.Split("☼")

        Return New Tuple(Of String, String)(workspaceAndDataset(0), workspaceAndDataset(1))
      Else
        Return Nothing
      End If
    End Function
    ''' <summary>
    ''' Queries the workspaces for the current credentials and rebuilds the catalog list, then
    ''' reselects the entity's saved workspace and dataset pair; exceptions from PowerBiHelper
    ''' propagate to the caller.
    ''' </summary>
    Private Sub ReloadCatalogsAndConfigureSelected()
      Dim tenantId = GeneralPage_TenantIdField.Text
      Dim clientId = GeneralPage_ClientIdField.Text
      Dim clientSecret = GeneralPage_ClientSecretField.Text

      Dim workspaces As List(Of PowerBiWorkspace) = Nothing

      ' All three credentials must be non-empty; otherwise nothing is queried and the existing
      ' list is left as it is, not cleared.
      If Not (String.IsNullOrEmpty(tenantId) Or String.IsNullOrEmpty(clientId) Or String.IsNullOrEmpty(clientSecret)) Then
        GeneralPage_CatalogField.Items.Clear()

        Dim powerBiHelper As New PowerBiHelper(tenantId, clientId, clientSecret)

        workspaces = powerBiHelper.ListWorkspaces()

        ' Adds one item for each dataset in each workspace, so a workspace with no datasets adds
        ' no items.
        For Each workspace In workspaces
          For Each dataset In workspace.Datasets
            GeneralPage_CatalogField.Items.Add(New DropDownInput.DropDownItem($"{workspace.Name}☼{dataset.Name}", $"{workspace.Name}\{dataset.Name}", $"{workspace.Name}☼{dataset.Name}"))
          Next dataset

        Next workspace

        ' The entity's saved pair is reselected by building the tag in the same
        ' "Workspace☼Dataset" form; a pair no longer returned by the service matches no item.
        If Not String.IsNullOrEmpty(Entity.WorkspaceName) And Not String.IsNullOrEmpty(Entity.DatasetName) Then
          Me.GeneralPage_CatalogField.SelectItemByTag($"{Entity.WorkspaceName}☼{Entity.DatasetName}")
        End If

      End If

    End Sub

    Private Function CreateExceptionWhenConnectingUiNotification(pException As Exception) As Notification
      ' The exception's message and stack trace are passed as the notification's detail text under
      ' a fixed localization key.
      Return New Notification(Notification.NotificationType.Exception, "ManagementService.Ui.PowerBiDatasourceSheet.Notification.ExceptionWhenConnecting", New LocalizableString() {}, pException.Message, NotificationSupporter.GetStackTrace(pException))
    End Function
    Private Function CreateConnectionSuccessfulUiNotification() As Notification
      Return New Notification(Notification.NotificationType.Information, "ManagementService.Ui.PowerBiDatasourceSheet.Notification.ConnectionSuccessful", New LocalizableString() {}, String.Empty, String.Empty)
    End Function

#End Region

  End Class

End Namespace
