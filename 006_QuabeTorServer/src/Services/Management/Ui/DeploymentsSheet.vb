' Shows past deployments on a single list page, in one table for incoming and one for outgoing
' deployments. The constructor lays out the two groups according to
' DeploymentConfiguration.Read.HasProfiles, wires the table and button events, and then fills both
' tables through the two reload methods. Each reload method queries WorkspaceContext for one
' deployment type and stores each PastDeployment as its row's tag. The download handlers read that
' tag back to export the deployment's notifications as an HTML file. The create button opens a
' DeploymentSheet window and refreshes the outgoing table when the window reports back.
Imports System.Drawing
Imports System.Linq
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Http
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class DeploymentsSheet
    Inherits PageSheet

#Region "Components"

    ''' <summary>
    ''' The columns are name 40%, source 30%, date 20% and result 10%, followed by an untitled
    ''' column 20 units wide that holds the download button; Columns(2) is the date column.
    ''' </summary>
    Protected ReadOnly Property ListPage_IncomingGroup_PastDeploymentsTable As Table =
      New Table(New Table.TableColumn() {New Table.TableColumn("[@ManagementService.Ui.DeploymentsSheet.ListPage.IncomingGroup.PastDeploymentsTable.NameColumn.Title@]", ComponentLength.FromPercentage(40), ControlHorizontalAlignment.Left, True),
                                         New Table.TableColumn("[@ManagementService.Ui.DeploymentsSheet.ListPage.IncomingGroup.PastDeploymentsTable.SourceColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left, True),
                                         New Table.TableColumn("[@ManagementService.Ui.DeploymentsSheet.ListPage.IncomingGroup.PastDeploymentsTable.DeploymentDateColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Right, True),
                                         New Table.TableColumn("[@ManagementService.Ui.DeploymentsSheet.ListPage.IncomingGroup.PastDeploymentsTable.ResultColumn.Title@]", ComponentLength.FromPercentage(10), ControlHorizontalAlignment.Left, True),
                                         New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right)})

    ''' <summary>
    ''' This has the same layout as the incoming table, except that the second column shows the
    ''' deployment target instead of the source.
    ''' </summary>
    Protected ReadOnly Property ListPage_OutgoingGroup_PastDeploymentsTable As Table =
      New Table(New Table.TableColumn() {New Table.TableColumn("[@ManagementService.Ui.DeploymentsSheet.ListPage.OutgoingGroup.PastDeploymentsTable.NameColumn.Title@]", ComponentLength.FromPercentage(40), ControlHorizontalAlignment.Left, True),
                                         New Table.TableColumn("[@ManagementService.Ui.DeploymentsSheet.ListPage.OutgoingGroup.PastDeploymentsTable.TargetColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left, True),
                                         New Table.TableColumn("[@ManagementService.Ui.DeploymentsSheet.ListPage.OutgoingGroup.PastDeploymentsTable.DeploymentDateColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Right, True),
                                         New Table.TableColumn("[@ManagementService.Ui.DeploymentsSheet.ListPage.OutgoingGroup.PastDeploymentsTable.ResultColumn.Title@]", ComponentLength.FromPercentage(10), ControlHorizontalAlignment.Left, True),
                                         New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Right)})

    Private ReadOnly Property ListPage_OutgoingGroup_NewDeploymentButton As Button =
      New Button(Symbol.Create, "[@ManagementService.Ui.DeploymentsSheet.ListPage.OutgoingGroup.CreateButton.Caption@]", "[@ManagementService.Ui.DeploymentsSheet.ListPage.OutgoingGroup.CreateButton.Tooltip@]")

#End Region

    ''' <summary>
    ''' HasProfiles is read three times here, and each read picks one layout: with profiles, both
    ''' groups get 50% height; without profiles, the incoming group takes 100% and the outgoing
    ''' group and its create button are hidden.
    ''' </summary>
    Friend Sub New()
      MyBase.New(Symbol.Deployment, "[@ManagementService.Ui.DeploymentsSheet.Title@]")

      'LIST PAGE
      Dim vListPage = Pages.AddItem(New Sheet.SheetPage("[@Core.Ui.EntityListSheet.ListPage.Title@]"))

      'List Page - Incoming Group
      With vListPage.Components.AddItem(New Group("[@ManagementService.Ui.DeploymentsSheet.ListPage.IncomingGroup.Title@]")).
                           CastAs(Of Group)
        If DeploymentConfiguration.Read.HasProfiles Then
          .Height = ComponentLength.FromPercentage(50)
        Else
          .Height = ComponentLength.FromPercentage(100)
        End If

        'List Page - Past Deployments Table
        With .Components
          ' Sorting on the zero-based date column in descending order puts the newest deployments
          ' first, which matches the order in which the reload methods add rows.
          ListPage_IncomingGroup_PastDeploymentsTable.Sort(ListPage_IncomingGroup_PastDeploymentsTable.Columns(2), SortOrder.Descending)
          .Add(ListPage_IncomingGroup_PastDeploymentsTable)
          ' The handler is attached only once, here. Later reloads clear and refill Rows on the
          ' same Table instance, so the subscription survives them.
          AddHandler ListPage_IncomingGroup_PastDeploymentsTable.CellButtonClicked, AddressOf ListPage_IncomingGroup_PastDeploymentsTable_CellButtonClicked
        End With
      End With

      'List Page - Outgoing Group
      With vListPage.Components.AddItem(New Group("[@ManagementService.Ui.DeploymentsSheet.ListPage.OutgoingGroup.Title@]")).
                           CastAs(Of Group)
        If DeploymentConfiguration.Read.HasProfiles Then
          .Height = ComponentLength.FromPercentage(50)
        Else
          ' The outgoing group is only hidden, not left out, so ReloadPastOutgoingDeploymentsTable
          ' still fills its table.
          .Visible = False
        End If

        'List Page - Past Deployments Table
        With .Components
          ListPage_OutgoingGroup_PastDeploymentsTable.Sort(ListPage_OutgoingGroup_PastDeploymentsTable.Columns(2), SortOrder.Descending)
          .Add(ListPage_OutgoingGroup_PastDeploymentsTable)
          AddHandler ListPage_OutgoingGroup_PastDeploymentsTable.CellButtonClicked, AddressOf ListPage_OutgoingGroup_PastDeploymentsTable_CellButtonClicked

          'List Page - Create Button
          ListPage_OutgoingGroup_NewDeploymentButton.Visible = DeploymentConfiguration.Read.HasProfiles
          ' The button is added in every case, and its visibility follows the same HasProfiles
          ' condition as its group.
          .Add(ListPage_OutgoingGroup_NewDeploymentButton)
          AddHandler ListPage_OutgoingGroup_NewDeploymentButton.Clicked, AddressOf ListPage_OutgoingGroup_CreateButton_Clicked
        End With
      End With

      ' The list page is the only page added, so Pages.First selects it.
      SelectedPage = Pages.First
      ReloadPastIncomingDeploymentsTable()
      ReloadPastOutgoingDeploymentsTable()
    End Sub

    ''' <summary>
    ''' This rebuilds the incoming table from scratch: it clears the rows, queries only deployments
    ''' whose Type equals Incoming, and adds them newest first. DeploymentDateTimeUtc must have a
    ''' value for every returned record, because .Value is read while ordering. If the query returns
    ''' nothing, the table is left empty.
    ''' </summary>
    Private Sub ReloadPastIncomingDeploymentsTable()
      With ListPage_IncomingGroup_PastDeploymentsTable.Rows
        .Clear()

        For Each vPastDeployment In WorkspaceContext.
                                    GetPastDeployments(New EntityPropertyQueryCondition(NameOf(PastDeployment.Type),
                                                                                        EntityPropertyQueryOperator.Equals,
                                                                                        PastDeployment.PastDeploymentType.Incoming)).
                                    Select(Function(qPastDeployment) qPastDeployment).
                                    OrderByDescending(Function(qPastDeployment) qPastDeployment.DeploymentDateTimeUtc.Value)
          ' Passing the PastDeployment to the row makes it the row's Tag. The CellButtonClicked
          ' handlers cast that Tag back to PastDeployment, so rows must keep that object.
          With .AddItem(New Table.TableRow(vPastDeployment)).Cells
            ' The date cell takes the text formatted in the user's local time with " " as the
            ' separator, plus the local DateTime itself. A Success result gets Symbol.Test in
            ' green, and any other result gets Symbol.Warning in a fixed RGB color. The button id
            ' "DownloadLog" must match the Case label in the click handler.
            .AddItems({New Table.TableTextCell(vPastDeployment.Name),
                       New Table.TableTextCell(vPastDeployment.Source),
                       New Table.TableTextCell(ServiceRequestContext.User.FormatShortDateTime(ServiceRequestContext.User.ConvertUtcToLclDateTime(vPastDeployment.DeploymentDateTimeUtc), " "), ServiceRequestContext.User.ConvertUtcToLclDateTime(vPastDeployment.DeploymentDateTimeUtc)),
                       New Table.TableSymbolCell(If(vPastDeployment.Result = PastDeployment.PastDeploymentResult.Success, Symbol.Test, Symbol.Warning), If(vPastDeployment.Result = PastDeployment.PastDeploymentResult.Success, Drawing.Color.Green, Color.FromArgb(181, 158, 4))),
                       New Table.TableButtonCell("DownloadLog", Symbol.Download, "[@ManagementService.Ui.DeploymentsSheet.ListPage.IncomingGroup.PastDeploymentsTable.DownloadLogButton.Tooltip@]")})
          End With
        Next
      End With
    End Sub

    ''' <summary>
    ''' This mirrors ReloadPastIncomingDeploymentsTable, but filters on Outgoing and shows Target.
    ''' It also runs again after the create window calls back.
    ''' </summary>
    Private Sub ReloadPastOutgoingDeploymentsTable()
      With ListPage_OutgoingGroup_PastDeploymentsTable.Rows
        .Clear()

        For Each vPastDeployment In WorkspaceContext.
                                    GetPastDeployments(New EntityPropertyQueryCondition(NameOf(PastDeployment.Type),
                                                                                        EntityPropertyQueryOperator.Equals,
                                                                                        PastDeployment.PastDeploymentType.Outgoing)).
                                    Select(Function(qPastDeployment) qPastDeployment).
                                    OrderByDescending(Function(qPastDeployment) qPastDeployment.DeploymentDateTimeUtc.Value)
          With .AddItem(New Table.TableRow(vPastDeployment)).Cells
            .AddItems({New Table.TableTextCell(vPastDeployment.Name),
                       New Table.TableTextCell(vPastDeployment.Target),
                       New Table.TableTextCell(ServiceRequestContext.User.FormatShortDateTime(ServiceRequestContext.User.ConvertUtcToLclDateTime(vPastDeployment.DeploymentDateTimeUtc), " "), ServiceRequestContext.User.ConvertUtcToLclDateTime(vPastDeployment.DeploymentDateTimeUtc)),
                       New Table.TableSymbolCell(If(vPastDeployment.Result = PastDeployment.PastDeploymentResult.Success, Symbol.Test, Symbol.Warning), If(vPastDeployment.Result = PastDeployment.PastDeploymentResult.Success, Drawing.Color.Green, Color.FromArgb(181, 158, 4))),
                       New Table.TableButtonCell("DownloadLog", Symbol.Download, "[@ManagementService.Ui.DeploymentsSheet.ListPage.OutgoingGroup.PastDeploymentsTable.DownloadLogButton.Tooltip@]")})
          End With
        Next
      End With
    End Sub

#Region "Event Handler"

    ''' <summary>
    ''' pSender is the id of the clicked button cell, and pData identifies the row, which is
    ''' resolved through GetRow. Only "DownloadLog" is handled, and any other id is ignored.
    ''' </summary>
    Private Sub ListPage_IncomingGroup_PastDeploymentsTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "DownloadLog"
          With CType(ListPage_IncomingGroup_PastDeploymentsTable.GetRow(pData).Tag, PastDeployment)
            ' The deployment's notifications are exported as an HTML document in the current
            ' user's language. The download is named after the deployment, with the HTML extension
            ' from IoSupporter appended.
            UiServiceRequestContext.InstructFileDownload(HttpFileDownload.CreateFromFile(FileType.HtmlDocument, .Notifications.Export(FileType.HtmlDocument, .Name, ServiceRequestContext.User.Language), .Name & IoSupporter.GetExtension(FileType.HtmlDocument)))
          End With
      End Select
    End Sub

    Private Sub ListPage_OutgoingGroup_PastDeploymentsTable_CellButtonClicked(pSender As String, pData As String)
      Select Case pSender
        Case "DownloadLog"
          With CType(ListPage_OutgoingGroup_PastDeploymentsTable.GetRow(pData).Tag, PastDeployment)
            ' This is the same export as in the incoming handler, applied to the selected outgoing
            ' deployment.
            UiServiceRequestContext.InstructFileDownload(HttpFileDownload.CreateFromFile(FileType.HtmlDocument, .Notifications.Export(FileType.HtmlDocument, .Name, ServiceRequestContext.User.Language), .Name & IoSupporter.GetExtension(FileType.HtmlDocument)))
          End With
      End Select
    End Sub

    Private Sub ListPage_OutgoingGroup_CreateButton_Clicked(pSender As String)
      ' The window callback ignores pResult and reloads the outgoing table however the window
      ' closed. The incoming table is not refreshed here.
      Page.DisplayWindow(New Window(New DeploymentSheet, Sub(pResult) ReloadPastOutgoingDeploymentsTable()))
    End Sub

#End Region

  End Class
End Namespace
