' Builds a library page sheet that lists the report documents of the session's current workspace
' whose users include the requesting user, newest first, with a search field that narrows the list
' by text. The constructor nests a search container above a documents table, wires the field's
' events and the table's data requests to ReloadDocuments, and loads the first data at once. Each
' reload builds one set of conditions and uses it twice: once with ordering, skip and limit to
' fetch a page, and once alone for the total count that the table needs for paging. The last
' requested offset is cached so the parameterless reload repeats the same page.
Option Strict On
Option Explicit On
Option Infer Off

Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Querying
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Ui

Namespace Services.Hub.Ui
    Friend Class LibrarySheet
        Inherits PageSheet

        ''' <summary>
        ''' Fixed 60-unit strip across the full width for the search group, while the bottom
        ''' container is sized at 100 percent in both directions.
        ''' </summary>
        Private ReadOnly Property TopContainer As Container = New Container(ComponentLength.FromPercentage(100),
                                                                            ComponentLength.FromAbsolute(60),
                                                                            ControlStackDirection.Horizontal,
                                                                            10,
                                                                            ControlHorizontalAlignment.Left,
                                                                            ControlVerticalAlignment.Top)

        Private ReadOnly Property TopContainer_SearchTextGroup As Group = New Group()

        Private ReadOnly Property TopContainer_SearchTextGroup_SearchTextField As TextField = New TextField("[@HubService.Ui.LibrarySheet.OverviewPage.SearchTextField.Title@]")

        Private ReadOnly Property BottomContainer As Container = New Container(ComponentLength.FromPercentage(100),
                                                                               ComponentLength.FromPercentage(100),
                                                                               ControlStackDirection.Horizontal,
                                                                               10,
                                                                               ControlHorizontalAlignment.Left,
                                                                               ControlVerticalAlignment.Top)

        Private ReadOnly Property BottomContainer_DocumentsGroup As Group = New Group()

        ''' <summary>
        ''' The table's MaximumDocumentCount becomes the page size, because ReloadDocuments uses it
        ''' as the query limit.
        ''' </summary>
        Private ReadOnly Property BottomContainer_DocumentsGroup_DocumentsTable As LibraryReportDocumentTable = New LibraryReportDocumentTable(5)

        ''' <summary>
        ''' Keeps the current offset of the documents table.
        ''' </summary>
        Private Property CachedFirstReportDocumentIndex As Integer = 0
        Private Property HasInitialDataBeenLoaded As Boolean = False

        Friend Sub New()

            MyBase.New(Symbol.Library, "[@HubService.Ui.LibrarySheet.Title@]")

            With Me.Pages.AddItem(New Sheet.SheetPage("[@HubService.Ui.LibrarySheet.OverviewPage.Title@]")).Components

                ' Nests the search field inside its group inside the top container in one chain.
                .AddItem(Me.TopContainer).CastAs(Of Container).Components.AddItem(Me.TopContainer_SearchTextGroup).CastAs(Of Group).Components.Add(Me.TopContainer_SearchTextGroup_SearchTextField)

                ' Both Enter and every change reload, starting again at the first page.
                AddHandler Me.TopContainer_SearchTextGroup_SearchTextField.OnEnterKeyPressed,
                    Sub()
                        Me.ReloadDocuments(0)
                    End Sub

                AddHandler Me.TopContainer_SearchTextGroup_SearchTextField.OnChange,
                    Sub()
                        Me.ReloadDocuments(0)
                    End Sub

                With .AddItem(Me.BottomContainer).CastAs(Of Container).Components.AddItem(Me.BottomContainer_DocumentsGroup).CastAs(Of Group).Components

                    With Me.BottomContainer_DocumentsGroup_DocumentsTable
                        .Width = ComponentLength.FromPercentage(100)
                        .Height = ComponentLength.FromPercentage(100)
                    End With

                    .Add(Me.BottomContainer_DocumentsGroup_DocumentsTable)

                    ' The table raises RequestData with a new first index when the user pages, and
                    ' the handler reloads from that offset.
                    AddHandler Me.BottomContainer_DocumentsGroup_DocumentsTable.RequestData, AddressOf Me.BottomContainer_DocumentsGroup_DocumentsTable_RequestData

                End With

            End With

            Me.SelectedPage = Me.Pages.First()

            ' Runs after the table is attached and its handler wired, and starts at the cached
            ' offset, which is still 0 here.
            Me.ReloadDocuments()

            Me.HasInitialDataBeenLoaded = True

        End Sub

        Private Sub ReloadDocuments()

            Me.ReloadDocuments(Me.CachedFirstReportDocumentIndex)

        End Sub

        Private Sub ReloadDocuments(ByVal pFirstReportDocumentIndex As Integer)

            Dim lConditions As New List(Of EntityQueryCondition)
            Dim lComponents As New List(Of EntityQueryComponent)

            Dim lReportDocuments As New EntityList(Of LibraryReportDocument)

            Me.CachedFirstReportDocumentIndex = pFirstReportDocumentIndex

            ' Scopes results to the current workspace and to documents whose Users list contains
            ' the requesting user.
            lConditions.Add(New EntityPropertyQueryCondition("Workspace", EntityPropertyQueryOperator.Equals, UiServiceRequestContext.Session.CurrentWorkspace))
            lConditions.Add(New ChildEntityListQueryCondition("Users", ChildEntityListQueryOperator.Contains, ServiceRequestContext.User))

            If Me.TopContainer_SearchTextGroup_SearchTextField.Text <> String.Empty Then
                ' The text is escaped into a regular expression pattern, so it is searched as typed,
                ' brackets too. An empty field adds no filter.
                lConditions.Add(New EntityPropertyQueryCondition("SearchText", EntityPropertyQueryOperator.MatchRegularExpressionPattern, Text.RegularExpressionSupporter.Escape(Me.TopContainer_SearchTextGroup_SearchTextField.Text)))
            End If

            ' The conditions are copied into the query first, while lConditions itself stays free
            ' of ordering and paging so the count covers every match, not just one page.
            For Each lCondition As EntityQueryCondition In lConditions
                lComponents.Add(lCondition)
            Next

            ' Newest first, which gives the skip a stable meaning across pages.
            lComponents.Add(New EntityPropertyQueryOrderBy("CreationDateTimeUtc", EntityQuerySortOrder.Descending))


            ' At offset 0 no skip is added.
            If pFirstReportDocumentIndex <> 0 Then
                lComponents.Add(New EntityQuerySkip(pFirstReportDocumentIndex))
            End If

            lComponents.Add(New EntityQueryLimit(Me.BottomContainer_DocumentsGroup_DocumentsTable.MaximumDocumentCount))

            ' For example, with offset 10 and 23 matches, the table gets at most
            ' MaximumDocumentCount documents starting at the 11th newest, plus the total 23 for
            ' its paging.
            Me.BottomContainer_DocumentsGroup_DocumentsTable.SetData(RuntimeContext.Repository.QueryEntities(Of LibraryReportDocument)(lComponents.ToArray()), RuntimeContext.Repository.CountEntities(Of LibraryReportDocument)(lConditions.ToArray()))

        End Sub

        Private Sub BottomContainer_DocumentsGroup_DocumentsTable_RequestData(ByVal pFirstReportDocumentIndex As Integer)

            Me.ReloadDocuments(pFirstReportDocumentIndex)

        End Sub

    End Class

End Namespace
