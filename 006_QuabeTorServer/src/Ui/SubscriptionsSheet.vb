' Builds the subscriptions list page for the client UI. It fills a sortable table with one row per
' subscription, each with edit, copy and delete buttons. The constructor stores the own-only flag
' and then calls ReloadEntitiesTable. That method queries the workspace, filtered to the current
' user when the flag is set, clears the rows and re-adds them ordered by name. The create button
' opens a type browser whose offered subscription types depend on which service handles the
' request. Copy clicks are handled here by cloning and persisting, and every other cell button
' goes to the base class.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Localization
Imports Newtonsoft.Json
Imports QuabeTor.Server.Services
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Data

Namespace Ui

    ''' <summary>
    ''' Represents the subscriptions page in the client UI.
    ''' </summary>
    Friend Class SubscriptionsSheet
        Inherits EntityListSheet(Of Subscription)

        ''' <summary> If set to <b>True</b> only subscriptions owned by the currently logged on user are displayed. </summary>
        Private _OnlyShowOwnSubscriptions As Boolean = False

        ''' <summary> If set to <b>True</b> only subscriptions owned by the currently logged on user are displayed. </summary>
        Private ReadOnly Property OnlyShowOwnSubscriptions As Boolean
            Get
                Return _OnlyShowOwnSubscriptions
            End Get
        End Property

        ''' <summary>
        ''' Creates a new instance of <see cref="SubscriptionsSheet"/>.
        ''' </summary>
        Friend Sub New(pEntityWindowManager As EntityWindowManager, pOnlyShowOwnSubscriptions As Boolean)
            MyBase.New(Symbol.Subscription, "[@Core.Ui.SubscriptionsSheet.Title@]", pEntityWindowManager)

            ' The flag must be assigned before the reload below, because ReloadEntitiesTable reads
            ' it to decide whether to add the user filter.
            _OnlyShowOwnSubscriptions = pOnlyShowOwnSubscriptions

            ' Fills the table once at construction, so the page is populated before it is first
            ' shown.
            ReloadEntitiesTable()
        End Sub

        ''' <summary>
        ''' Create <see cref="Table.TableColumn"/> objects for the <see cref="EntityListSheet(Of TEntity).EntitiesTable"/>.
        ''' </summary>
        Protected Overrides Function CreateTableColumns() As IEnumerable(Of Table.TableColumn)
            ' The five data columns take 30+20+20+15+15 = 100 percent of the width. The three
            ' trailing 20-unit columns hold the edit, copy and delete button cells, so this order
            ' must match the cell order added per row in ReloadEntitiesTable.
            Dim lTableColumns As New List(Of Table.TableColumn) From {
                New Table.TableColumn("[@Core.Ui.SubscriptionsSheet.ListPage.SubscriptionsTable.NameColumn.Title@]", ComponentLength.FromPercentage(30), ControlHorizontalAlignment.Left, True),
                New Table.TableColumn("[@Core.Ui.SubscriptionsSheet.ListPage.SubscriptionsTable.TypeColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Left, True),
                New Table.TableColumn("[@Core.Ui.SubscriptionsSheet.ListPage.SubscriptionsTable.UserColumn.Title@]", ComponentLength.FromPercentage(20), ControlHorizontalAlignment.Left, True),
                New Table.TableColumn("[@Core.Ui.SubscriptionsSheet.ListPage.SubscriptionsTable.LastExecutionColumn.Title@]", ComponentLength.FromPercentage(15), ControlHorizontalAlignment.Center, True),
                New Table.TableColumn("[@Core.Ui.SubscriptionsSheet.ListPage.SubscriptionsTable.NextExecutionColumn.Title@]", ComponentLength.FromPercentage(15), ControlHorizontalAlignment.Center, True),
                New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center),
                New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)
            }

            Return lTableColumns
        End Function

        ''' <summary>
        ''' Create all <see cref=" Button"/> objects that are added to the header panel of the
        ''' <see cref="EntityListSheet(Of TEntity).ListPage">list page</see>.
        ''' </summary>
        Protected Overrides Function CreateButtons() As IEnumerable(Of Button)
            Dim lCreateButton As Button = Nothing
            Dim lButtons As New List(Of Button)()

            lCreateButton = New Button(Symbol.Create, "[@Core.Ui.SubscriptionsSheet.ListPage.CreateButton.Caption@]", "[@Core.Ui.SubscriptionsSheet.ListPage.CreateButton.Tooltip@]")
            lButtons.Add(lCreateButton)

            ' Wires the create button to the handler that opens the subscription type browser.
            AddHandler lCreateButton.Clicked, AddressOf ListPage_CreateButton_Clicked

            Return lButtons
        End Function

        ''' <summary>
        ''' Reloads all entities from the repository and refreshes the <see cref="EntityListSheet(Of TEntity).EntitiesTable"/>.
        ''' </summary>
        Protected Overrides Sub ReloadEntitiesTable()
            Dim lQueryConditions As New List(Of EntityQueryCondition)

            ' When the flag is set, the query keeps only subscriptions whose User equals the user
            ' of the current request; otherwise an empty condition array is passed.
            If OnlyShowOwnSubscriptions Then
                lQueryConditions.Add(New EntityPropertyQueryCondition("User", EntityPropertyQueryOperator.Equals, ServiceRequestContext.User))
            End If

            With ListPage_EntitiesTable.Rows

                ' Rows are cleared before re-adding so repeated reloads, such as the one after a
                ' copy, do not duplicate entries.
                .Clear()

                Dim lSubscriptions As EntityList(Of Subscription) = WorkspaceContext.GetSubscriptions(lQueryConditions.ToArray())
                Dim lSortedSubscriptions = From qSubscription In lSubscriptions Order By qSubscription.Name

                For Each lSubscription In lSortedSubscriptions
                    ' The row is built around the subscription itself; the copy handler later
                    ' parses the data it receives for a cell button as a Guid.
                    Dim lRow As Table.TableRow = .AddItem(New Table.TableRow(lSubscription))

                    ' Both date cells display the user's local short format, but their SortValue
                    ' holds the converted DateTime, so sorting is chronological rather than by
                    ' text. The button cell names "Edit", "CreateCopy" and "Delete" are the values
                    ' that arrive as pSender in the cell click handler.
                    lRow.Cells.AddItems(
                        New Table.TableTextCell(lSubscription.Name),
                        New Table.TableTextCell(LocalizationSupporter.GetEntityTypeSingularName(lSubscription.GetType()).GetLocalizedText()),
                        New Table.TableTextCell(lSubscription.User.Name),
                        New Table.TableTextCell(ServiceRequestContext.User.FormatShortDateTime(ServiceRequestContext.User.ConvertUtcToLclDateTime(lSubscription.LastExecutionDateTimeUtc))) With {.SortValue = ServiceRequestContext.User.ConvertUtcToLclDateTime(lSubscription.LastExecutionDateTimeUtc)},
                        New Table.TableTextCell(ServiceRequestContext.User.FormatShortDateTime(ServiceRequestContext.User.ConvertUtcToLclDateTime(lSubscription.GetNextPlannedExecutionDateTimeUtc()))) With {.SortValue = ServiceRequestContext.User.ConvertUtcToLclDateTime(lSubscription.GetNextPlannedExecutionDateTimeUtc())},
                        New Table.TableButtonCell("Edit", Symbol.Edit, "[@Core.Ui.SubscriptionsSheet.ListPage.SubscriptionsTable.EditButton.Tooltip@]"),
                        New Table.TableButtonCell("CreateCopy", Symbol.Clone, "[@Core.Ui.SubscriptionsSheet.ListPage.SubscriptionsTable.CreateCopyButton.Tooltip@]"),
                        New Table.TableButtonCell("Delete", Symbol.Delete, "[@Core.Ui.SubscriptionsSheet.ListPage.SubscriptionsTable.DeleteButton.Tooltip@]")
                    )
                Next lSubscription
            End With
        End Sub

        Private Sub ListPage_CreateButton_Clicked(pSender As String)
            Dim lEntityTypes As New List(Of Type)

            ' The match compares the exact runtime type of the service. For a service that is
            ' neither of the two cases, no type is added and the browser receives an empty list.
            Select Case ServiceRequestContext.Service.GetType()
                Case GetType(Services.Hub.HubService)

                    ' Hub users are offered only report subscriptions, and only with the Subscribe
                    ' permission in the current workspace; without it the list stays empty.
                    If ServiceRequestContext.User.HasReportAuthorization(UiServiceRequestContext.Session.CurrentWorkspace, ReportAuthorization.ReportPermission.Subscribe) Then
                        lEntityTypes.Add(GetType(ReportSubscription))
                    End If

                ' The management service always offers both report and datasource object
                ' subscriptions, with no permission check here.
                Case GetType(Services.Management.ManagementService)
                    lEntityTypes.Add(GetType(ReportSubscription))
                    lEntityTypes.Add(GetType(DatasourceObjectSubscription))
            End Select

            ' The browser's callback receives the chosen Type in the result's Tag and opens the
            ' create window for it; a cancelled browser does nothing.
            Page.DisplayWindow(BrowserSheet.CreateSubscriptionTypeBrowserWindow(lEntityTypes,
                                                                                                    Sub(pResult As Window.WindowResult)
                                                                                                        If Not (pResult.HasBeenCancelled) Then
                                                                                                            DisplayCreateEntityWindow(CType(pResult.Tag, Type))
                                                                                                        End If
                                                                                                    End Sub))
        End Sub

        Protected Overrides Sub ListPage_EntitiesTable_CellButtonClicked(pSender As String, pData As String)

            Select Case pSender
                Case "CreateCopy"
                    ' Loads the subscription by the Guid parsed from pData and casts its copy back
                    ' to Subscription, so the copy keeps the concrete subscription type.
                    With CType(RuntimeContext.Repository.QueryEntity(Of Subscription)(New Guid(pData)).GetCopy(), Subscription)
                        ' Appends "_Copy_" and the local server time in yyyyMMdd_HHmm_ss form to
                        ' the original name, so each copy gets a different name from its source.
                        .Name = $"{ .Name}_Copy_{DateTime.Now.ToString("yyyyMMdd_HHmm_ss")}"
                        .Persist()

                        ' Reloads so the persisted copy appears in its name-sorted position.
                        ReloadEntitiesTable()
                    End With

                Case Else
                    ' Edit, Delete and any other button names are left to the base class handling.
                    MyBase.ListPage_EntitiesTable_CellButtonClicked(pSender, pData)
            End Select
        End Sub

    End Class

End Namespace
