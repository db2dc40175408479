' Shows past task executions as a calendar: three consecutive month views colour each day by the
' highest result value found on it, a day view lists the runs of the selected day, and a side pane
' edits the filter. The month and day reloads both build their SQL through
' BuildFilterConditionQuery, which turns the shared filter, the display scope and a local time
' window into parameterised SQL against the ExecutionCalendar_PastTaskExecutions table. The month
' views, the day view and the filter table all read m_Filter, so each change to it is followed by
' the three Reload methods. Times are converted between local and UTC with the current user's time
' zone.
Imports System.Drawing
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Services

Namespace Ui
''' <summary>
''' Lays out the month group, the day group and the filter pane side by side. The index-based
''' accessors below rely on the child order set in the constructor.
''' </summary>
Friend Class ExecutionCalendar
    Inherits SizableControl

    ''' <summary>
    ''' Outcome of QueryExecutions. Success carries the rows, while TooManyResults means the count
    ''' limit was exceeded and nothing was loaded.
    ''' </summary>
    Private Enum ExecutionQueryResultType As Byte
        Success = 0
        TooManyResults = 1
    End Enum
    ''' <summary>
    ''' Picks the SELECT clause in BuildFilterConditionQuery. Count yields a single COUNT(*) scalar,
    ''' and Entities yields the columns needed to build PastTaskExecution rows.
    ''' </summary>
    Private Enum ExecutionQueryType As Byte
        Count = 0
        Entities = 1
    End Enum

    ''' <summary>
    ''' Shared filter state read by every query and by ReloadFilters. The add and remove handlers
    ''' change its lists in place and then reload by hand, because only the Filter setter reloads on
    ''' its own.
    ''' </summary>
    Private m_Filter As ExecutionCalendarFilter = New ExecutionCalendarFilter

    ''' <summary>
    ''' Pairs the result type with the rows. Executions is Nothing for TooManyResults, so callers
    ''' read it only after checking that Type is Success.
    ''' </summary>
    Private Class ExecutionQueryResult
        Private Sub New(ByVal pType As ExecutionQueryResultType, ByVal pExecutions As IEnumerable(Of PastTaskExecution))
            Type = pType
            Executions = pExecutions
        End Sub

        Friend Shared Function CreateFromSuccess(ByVal pExecutions As IEnumerable(Of PastTaskExecution)) As ExecutionQueryResult
            Return New ExecutionQueryResult(ExecutionQueryResultType.Success, pExecutions)
        End Function

        Friend Shared Function CreateFromTooManyResults() As ExecutionQueryResult
            Return New ExecutionQueryResult(ExecutionQueryResultType.TooManyResults, Nothing)
        End Function

        Friend ReadOnly Property Type As ExecutionQueryResultType
        Friend ReadOnly Property Executions As IEnumerable(Of PastTaskExecution)
    End Class
    Private Class ExecutionCalendarFilterQuery
        Friend ReadOnly Property SqlQuery As String = String.Empty
        Friend ReadOnly Property Parameters As Object() = Nothing

        Friend Sub New(ByVal pSqlQuery As String, ByVal pParameters As Object())
            SqlQuery = pSqlQuery
            Parameters = pParameters
        End Sub
    End Class

    ''' <summary>
    ''' The accessors below find controls by position, so they break if the constructor adds the
    ''' groups or their children in another order. Index 0 is the month group, 1 the day group and 2
    ''' the filter pane.
    ''' </summary>
    Private ReadOnly Property MonthViewGroup As Group
        Get
            MonthViewGroup = ChildComponents(0).CastAs(Of Group)
        End Get
    End Property
    Private ReadOnly Property MonthViewGroup_MonthView1 As MonthView
        Get
            MonthViewGroup_MonthView1 = MonthViewGroup.Components.First.CastAs(Of MonthView)
        End Get
    End Property
    ''' <summary>
    ''' Components.Item(1) is the middle of the three month views, while First and Last are the
    ''' outer ones.
    ''' </summary>
    Private ReadOnly Property MonthViewGroup_MonthView2 As MonthView
        Get
            MonthViewGroup_MonthView2 = MonthViewGroup.Components.Item(1).CastAs(Of MonthView)
        End Get
    End Property
    Private ReadOnly Property MonthViewGroup_MonthView3 As MonthView
        Get
            MonthViewGroup_MonthView3 = MonthViewGroup.Components.Last.CastAs(Of MonthView)
        End Get
    End Property
    Private ReadOnly Property DayViewGroup As Group
        Get
            DayViewGroup = ChildComponents(1).CastAs(Of Group)
        End Get
    End Property
    Private ReadOnly Property DayViewGroup_DayView As DayView
        Get
            DayViewGroup_DayView = DayViewGroup.Components.First.CastAs(Of DayView)
        End Get
    End Property
    ''' <summary>
    ''' Last child of the day group, shown instead of the day view when the selected day has more
    ''' than 500 matching runs.
    ''' </summary>
    Private ReadOnly Property DayViewGroup_RequiresMoreFiltersLabel As Label
        Get
            DayViewGroup_RequiresMoreFiltersLabel = DayViewGroup.Components.Last.CastAs(Of Label)
        End Get
    End Property
    Private ReadOnly Property FilterPaneGroup As Group
        Get
            FilterPaneGroup = ChildComponents(2).CastAs(Of Group)
        End Get
    End Property
    Private ReadOnly Property FilterPaneGroup_TitleLabel As Label
        Get
            FilterPaneGroup_TitleLabel = FilterPaneGroup.Components(0).CastAs(Of Label)
        End Get
    End Property
    Private ReadOnly Property FilterPaneGroup_CurrentFiltersTable As Table
        Get
            FilterPaneGroup_CurrentFiltersTable = FilterPaneGroup.Components(1).CastAs(Of Table)
        End Get
    End Property
    Private ReadOnly Property FilterPaneGroup_AddFilterButton As Button
        Get
            FilterPaneGroup_AddFilterButton = FilterPaneGroup.Components(2).CastAs(Of Button)
        End Get
    End Property

    ''' <summary>
    ''' These three colours serve both the month-view day markings and the day-view item
    ''' backgrounds, so a result looks the same in both places.
    ''' </summary>
    Private Shared ReadOnly Property SuccessColor As Drawing.Color = Color.Green
    ''' <summary>
    ''' Red channel at half intensity with no green or blue, giving a dark red.
    ''' </summary>
    Private Shared ReadOnly Property FailedOrAbortedColor As Drawing.Color = Color.FromArgb(&H7F, 0, 0)
    Private Shared ReadOnly Property SkippedColor As Drawing.Color = Color.DarkGoldenrod

    ''' <summary>
    ''' Assigning a new filter refreshes everything. Code that edits the current filter's lists
    ''' instead must call the reloads itself, as the handlers do.
    ''' </summary>
    Private Property Filter As ExecutionCalendarFilter
        Get
            Filter = m_Filter
        End Get
        Set
            m_Filter = Value
            ReloadMonthViews()
            ReloadDayView()
            ReloadFilters()
        End Set
    End Property
    ''' <summary>
    ''' Default only; the constructor always overwrites it with the scope passed in.
    ''' </summary>
    Private _DisplayScope As ExecutionDataDisplayScope = ExecutionDataDisplayScope.DependingOnUserType
    Private ReadOnly Property DisplayScope As ExecutionDataDisplayScope
        Get
            DisplayScope = _DisplayScope
        End Get
    End Property
    ''' <summary>
    ''' Workspaces the caller allows. They are used when no workspace filter is set, and they limit
    ''' the workspace, report and task browsers.
    ''' </summary>
    Private _AvailableWorkspaces As IEnumerable(Of Workspace) = Nothing
    Private ReadOnly Property AvailableWorkspaces As IEnumerable(Of Workspace)
        Get
            AvailableWorkspaces = _AvailableWorkspaces
        End Get
    End Property

    ''' <summary>
    ''' Builds the controls, wires the events and loads the data. Handlers are attached only after
    ''' the initial Month and SelectedDay assignments, so those assignments trigger no reloads, and
    ''' the three Reload calls at the end perform the first load.
    ''' </summary>
    Friend Sub New(ByVal pDisplayScope As ExecutionDataDisplayScope, ByVal pAllowFiltering As Boolean, ByVal pWorkspaces As IEnumerable(Of Workspace))
        MyBase.New
        Dim lCurrentDate As Month = Nothing

        _DisplayScope = pDisplayScope
        _AvailableWorkspaces = pWorkspaces

        'BEGIN RESOURCEEXTRACTION

        'EXTRACTIONCONTROLDEFAULTPROPERTY:@Core.Ui.ExecutionCalendar.Month.Title
        ChildComponents.AddItems(New Group, New Group, New Group)

        ' Fixed at 250 wide, with 40 between the stacked month views.
        With MonthViewGroup
            'BEGIN EXTRACTIONCONTROLPROPERTIES
            .Width = ComponentLength.FromAbsolute(250)
            .Height = ComponentLength.FromPercentage(100)
            .StackSpacing = 40
            'END EXTRACTIONCONTROLPROPERTIES
            .Components.AddItems(New MonthView, New MonthView, New MonthView)
        End With
        ' The month views show the current month and the two before it, oldest first. For a
        ' current local date in March, view 1 is January, view 2 is February and view 3 is March.
        lCurrentDate = New Month(ServiceRequestContext.User.GetCurrentLclDate)
        With MonthViewGroup_MonthView1
            ' Only the first view navigates. Its MonthChanged handler moves the other two along,
            ' so the three months stay consecutive.
            .AllowNavigation = True
            .Month = lCurrentDate.GetMonthBefore.GetMonthBefore
        End With
        With MonthViewGroup_MonthView2
            .AllowNavigation = False
            .Month = lCurrentDate.GetMonthBefore
        End With
        With MonthViewGroup_MonthView3
            .AllowNavigation = False
            ' Today in view 3 is the selected day that GetSelectedDay returns when neither other
            ' view holds a selection.
            .SelectedDay = ServiceRequestContext.User.GetCurrentLclDate
            .Month = lCurrentDate
        End With
        With DayViewGroup
            'BEGIN EXTRACTIONCONTROLPROPERTIES
            .Width = ComponentLength.FromPercentage(100)
            .Height = ComponentLength.FromPercentage(100)
            'END EXTRACTIONCONTROLPROPERTIES
            .Components.Add(New DayView)
            .Components.Add(New Label)
        End With

        With DayViewGroup_DayView
            'BEGIN EXTRACTIONCONTROLPROPERTIES
            .Width = ComponentLength.FromPercentage(100)
            .Height = ComponentLength.FromPercentage(100)
            ' Hidden until ReloadDayView gets a Success result.
            .Visible = False
            'END EXTRACTIONCONTROLPROPERTIES
        End With

        With DayViewGroup_RequiresMoreFiltersLabel
            'BEGIN EXTRACTIONCONTROLPROPERTIES
            .Width = ComponentLength.FromPercentage(100)
            .Height = ComponentLength.FromPercentage(100)
            .HorizontalAlignment = HorizontalTextAlignment.Center
            .VerticalAlignment = ControlVerticalAlignment.Center
            'END EXTRACTIONCONTROLPROPERTIES
            'BEGIN EXTRACTIONCONTROLTEXTPROPERTY:Text
            .Text = "[@Core.Ui.ExecutionCalendar.DayView.RequiresMoreFiltersLabelLabel.Text@]"
            'END EXTRACTIONCONTROLTEXTPROPERTY
        End With
        'END RESOURCEEXTRACTION
        With FilterPaneGroup
            ' The filter pane matches the month group's 250 width.
            .Width = ComponentLength.FromAbsolute(250)
            .Height = ComponentLength.FromPercentage(100)
            .Components.Add(New Label)
            ' Three columns: a 20-wide symbol, a name filling the remaining width, and a 20-wide
            ' remove button.
            .Components.Add(New Table(New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Left), New Table.TableColumn(String.Empty, ComponentLength.FromPercentage(100), ControlHorizontalAlignment.Left), New Table.TableColumn(String.Empty, ComponentLength.FromAbsolute(20), ControlHorizontalAlignment.Center)))
            .Components.Add(New Button(Symbol.Add, "[@Core.Ui.ExecutionCalendar.FilterPane.AddFilterButton.Caption@]", "[@Core.Ui.ExecutionCalendar.FilterPane.AddFilterButton.Tooltip@]"))
        End With

        FilterPaneGroup_TitleLabel.Text = "[@Core.Ui.ExecutionCalendar.FilterPane.Title@]"
        FilterPaneGroup_AddFilterButton.Width = ComponentLength.FromPercentage(100)
        ' When filtering is not allowed the pane is only hidden; the filter and the display scope
        ' still shape every query.
        FilterPaneGroup.Visible = pAllowFiltering

        ' These handlers keep at most one month view holding a selected day and keep the three
        ' months consecutive.
        AddHandler MonthViewGroup_MonthView1.MonthChanged, AddressOf MonthViewGroup_MonthView1_MonthChanged
        AddHandler MonthViewGroup_MonthView1.SelectedDayChanged, AddressOf MonthViewGroup_MonthView1_SelectedDayChanged
        AddHandler MonthViewGroup_MonthView2.SelectedDayChanged, AddressOf MonthViewGroup_MonthView2_SelectedDayChanged
        AddHandler MonthViewGroup_MonthView3.SelectedDayChanged, AddressOf MonthViewGroup_MonthView3_SelectedDayChanged
        AddHandler DayViewGroup_DayView.ItemClicked, AddressOf DayViewGroup_DayView_ItemClicked
        AddHandler FilterPaneGroup_CurrentFiltersTable.CellButtonClicked, AddressOf FilterPaneGroup_CurrentFiltersTableCellButtonClicked
        AddHandler FilterPaneGroup_AddFilterButton.Clicked, AddressOf FilterPaneGroup_AddFilterButton_Clicked

        ReloadMonthViews()
        ReloadDayView()
        ReloadFilters()
    End Sub

    ''' <summary>
    ''' The three groups are stacked left to right, 20 apart.
    ''' </summary>
    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        Return ControlStackDirection.Horizontal
    End Function
    Protected Overrides Function GetBoxStackSpacing() As Double
        Return 20
    End Function

    ''' <summary>
    ''' Rebuilds the filter table from scratch, with workspaces first, then users, reports and
    ''' tasks. Each row is created with its entity, which the remove handler later reads back from
    ''' the row's Tag to decide which list to take it out of.
    ''' </summary>
    Private Sub ReloadFilters()
        Dim lCurrentFiltersTableRows As ComponentCollection(Of Table.TableRow) = FilterPaneGroup_CurrentFiltersTable.Rows

        lCurrentFiltersTableRows.Clear()
        For Each lWorkspace In Filter.FilteredWorkspaces
            With lCurrentFiltersTableRows.AddItem(New Table.TableRow(lWorkspace))
                .Cells.Add(New Table.TableSymbolCell(Symbol.Workspace))
                .Cells.Add(New Table.TableTextCell(lWorkspace.Name, False))
                ' The "Remove" id here is what
                ' FilterPaneGroup_CurrentFiltersTableCellButtonClicked matches on, so the two must
                ' change together.
                .Cells.Add(New Table.TableButtonCell("Remove", Symbol.Remove, "[@Core.Ui.ExecutionCalendar.FilterPane.Table.RemoveButton.Tooltip@]"))
            End With
        Next
        For Each lUser In Filter.FilteredUsers
            With lCurrentFiltersTableRows.AddItem(New Table.TableRow(lUser))
                .Cells.Add(New Table.TableSymbolCell(Symbol.User))
                .Cells.Add(New Table.TableTextCell(lUser.Name, False))
                .Cells.Add(New Table.TableButtonCell("Remove", Symbol.Remove, "[@Core.Ui.ExecutionCalendar.FilterPane.Table.RemoveButton.Tooltip@]"))
            End With
        Next
        For Each lReport In Filter.FilteredReports
            With lCurrentFiltersTableRows.AddItem(New Table.TableRow(lReport))
                .Cells.Add(New Table.TableSymbolCell(Symbol.Report))
                .Cells.Add(New Table.TableTextCell(lReport.Name, False))
                .Cells.Add(New Table.TableButtonCell("Remove", Symbol.Remove, "[@Core.Ui.ExecutionCalendar.FilterPane.Table.RemoveButton.Tooltip@]"))
            End With
        Next
        For Each lTask In Filter.FilteredTasks
            With lCurrentFiltersTableRows.AddItem(New Table.TableRow(lTask))
                .Cells.Add(New Table.TableSymbolCell(Symbol.Task))
                .Cells.Add(New Table.TableTextCell(lTask.Name, False))
                .Cells.Add(New Table.TableButtonCell("Remove", Symbol.Remove, "[@Core.Ui.ExecutionCalendar.FilterPane.Table.RemoveButton.Tooltip@]"))
            End With
        Next
        lCurrentFiltersTableRows = Nothing
    End Sub
    ''' <summary>
    ''' Colours each day of the three shown months from one query over their whole range. A day
    ''' keeps the highest Result value of any run that starts or ends on it. Days strictly between a
    ''' run's start day and end day are not marked by that run.
    ''' </summary>
    Private Sub ReloadMonthViews()
        Dim lDay As Date = Date.MaxValue
        Dim lFirstDay As Date = Date.MaxValue
        Dim lLastDay As Date = Date.MaxValue
        Dim lStartDay As Date = Date.MaxValue
        Dim lEndDay As Date = Date.MaxValue
        ' Keyed by month number. Three consecutive months never share a number, even across a year
        ' end: November, December and January give 11, 12 and 1.
        Dim lMonthViews As New Dictionary(Of Integer, MonthView)
        Dim lDays As New Dictionary(Of Long, PastTaskExecution.PastTaskExecutionResult)
        Dim lQuery As ExecutionCalendarFilterQuery = Nothing

        lMonthViews.Add(MonthViewGroup_MonthView1.Month.Month, MonthViewGroup_MonthView1)
        lMonthViews.Add(MonthViewGroup_MonthView2.Month.Month, MonthViewGroup_MonthView2)
        lMonthViews.Add(MonthViewGroup_MonthView3.Month.Month, MonthViewGroup_MonthView3)
        ' The range runs from the first day of view 1 to the end of view 3's last day. The query
        ' adds 24 hours so that last day is fully covered; views January to March give January 1
        ' 00:00 to April 1 00:00 local time.
        lFirstDay = MonthViewGroup_MonthView1.Month.GetFirstDay
        lLastDay = MonthViewGroup_MonthView3.Month.GetLastDay
        For Each lMonthView In lMonthViews.Values
            lMonthView.ClearColors()
        Next
        'BEGIN EXECUTE QUERY
        lQuery = BuildFilterConditionQuery(ExecutionQueryType.Entities, lFirstDay, lLastDay.AddHours(24))
        ' The columns hold UTC ticks. Each is read as a Long, turned into a Date, converted to the
        ' user's local time and truncated to the day, so every run maps to local calendar days.
        For Each lPastTaskExecution In RuntimeContext.Repository.GetDirectQueryResult(lQuery.SqlQuery, lQuery.Parameters).Rows
            lStartDay = DateTimeSupporter.GetDayDateTime(ConvertToLcl(New Date(lPastTaskExecution.GetValue(Of Long)("StartDateTimeUtc"))))
            lEndDay = DateTimeSupporter.GetDayDateTime(ConvertToLcl(New Date(lPastTaskExecution.GetValue(Of Long)("EndDateTimeUtc"))))
            ' The byte comparison keeps the larger Result per day, so when several runs share a
            ' day the higher enum value decides its colour. The end day gets the same treatment
            ' because a run can cross midnight.
            If Not lDays.ContainsKey(lStartDay.Ticks) OrElse lDays(lStartDay.Ticks) < lPastTaskExecution.GetValue(Of Byte)("Result") Then lDays(lStartDay.Ticks) = lPastTaskExecution.GetValue(Of Byte)("Result")
            If Not lDays.ContainsKey(lEndDay.Ticks) OrElse lDays(lEndDay.Ticks) < lPastTaskExecution.GetValue(Of Byte)("Result") Then lDays(lEndDay.Ticks) = lPastTaskExecution.GetValue(Of Byte)("Result")
        Next
        lQuery = Nothing
        'END EXECUTE QUERY

        lDay = lFirstDay.AddDays(-1)
        ' Starts one day early because the loop increments before it tests. That makes lFirstDay
        ' the first day checked and lLastDay the last.
        Do
            lDay = lDay.AddDays(1)
            If lDay > lLastDay Then Exit Do
            If lDays.ContainsKey(lDay.Ticks) Then
                ' Result values outside these cases leave the day uncoloured here, unlike
                ' GetColor, which throws for them.
                Select Case lDays(lDay.Ticks)
                    Case PastTaskExecution.PastTaskExecutionResult.Success
                        lMonthViews(lDay.Month).AssignColor(lDay, SuccessColor)
                    Case PastTaskExecution.PastTaskExecutionResult.Failed, PastTaskExecution.PastTaskExecutionResult.Aborted
                        lMonthViews(lDay.Month).AssignColor(lDay, FailedOrAbortedColor)
                    Case PastTaskExecution.PastTaskExecutionResult.Skipped
                        lMonthViews(lDay.Month).AssignColor(lDay, SkippedColor)
                End Select
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Fills the day view for the selected day, or shows the more-filters label when
    ''' QueryExecutions reports too many runs.
    ''' </summary>
    Private Sub ReloadDayView()
        Dim lDayViewItem As DayView.DayViewItem = Nothing
        Dim lDayViewItems As New List(Of DayView.DayViewItem)
        Dim lExecutionQueryResult As ExecutionQueryResult = Nothing

        'BEGIN EXECUTE QUERY
        lExecutionQueryResult = QueryExecutions(GetSelectedDay)
        'END EXECUTE QUERY
        Select Case lExecutionQueryResult.Type
            ' Times are shown in the user's local zone. The item id is the execution's Guid as
            ' text, which DayViewGroup_DayView_ItemClicked parses back to load the entity.
            Case ExecutionQueryResultType.Success
                For Each lPastTaskExecution In lExecutionQueryResult.Executions
                    lDayViewItem = New DayView.DayViewItem(lPastTaskExecution.Id.ToString, ConvertToLcl(lPastTaskExecution.StartDateTimeUtc), ConvertToLcl(lPastTaskExecution.EndDateTimeUtc), Color.White, GetColor(lPastTaskExecution))
                    lDayViewItem.Caption = LocalizationSupporter.GetExecutionType(lPastTaskExecution).GetLocalizedText
                    lDayViewItem.SubCaption = LocalizationSupporter.GetExecutionName(lPastTaskExecution).GetLocalizedText
                    lDayViewItem.Title = LocalizationSupporter.GetExecutionTrigger(lPastTaskExecution).GetLocalizedText
                    lDayViewItem.Subtitle = GetDurationText(lPastTaskExecution)
                    lDayViewItems.Add(lDayViewItem)
                Next

                DayViewGroup_DayView.Visible = True
                DayViewGroup_RequiresMoreFiltersLabel.Visible = False
            Case ExecutionQueryResultType.TooManyResults
                DayViewGroup_DayView.Visible = False
                DayViewGroup_RequiresMoreFiltersLabel.Visible = True
        End Select
        ' Runs in both cases. After TooManyResults the list is empty, so the hidden day view is
        ' still cleared of the previous day's items.
        DayViewGroup_DayView.SetData(GetSelectedDay, lDayViewItems.ToArray)
    End Sub

    ''' <summary>
    ''' Counts first and loads entities only when the count is 500 or fewer, so a day with 501
    ''' matching runs returns TooManyResults without reading any rows. Both queries cover pDayLcl to
    ''' 24 hours later in local time.
    ''' </summary>
    Private Function QueryExecutions(ByVal pDayLcl As Date) As ExecutionQueryResult
        Dim lCountQuery As ExecutionCalendarFilterQuery = Nothing
        Dim lEntityQuery As ExecutionCalendarFilterQuery = Nothing

        lCountQuery = BuildFilterConditionQuery(ExecutionQueryType.Count, pDayLcl, pDayLcl.AddHours(24))
        If RuntimeContext.Repository.GetDirectQueryScalarResult(Of Integer)(lCountQuery.SqlQuery, lCountQuery.Parameters) > 500 Then
            Return ExecutionQueryResult.CreateFromTooManyResults
        End If

        lCountQuery = Nothing
        lEntityQuery = BuildFilterConditionQuery(ExecutionQueryType.Entities, pDayLcl, pDayLcl.AddHours(24))
        Return ExecutionQueryResult.CreateFromSuccess(RuntimeContext.Repository.GetDirectQueryEntities(Of PastTaskExecution)(lEntityQuery.SqlQuery, lEntityQuery.Parameters))
    End Function
    Private Function BuildFilterConditionQuery(ByVal pType As ExecutionQueryType, ByVal pFromDateTimeLcl As Date, ByVal pToDateTimeLcl As Date) As ExecutionCalendarFilterQuery
        Dim lFilterConditionQueryParameters As New List(Of Object)
        Dim lFilteredUsers As New EntityList(Of User)
        Dim lFilteredWorkspaces As New EntityList(Of Workspace)
        Dim lBaseQuery As String = String.Empty
        Dim lUserFilterConditionQuery As String = String.Empty
        Dim lWorkspaceFilterConditionQuery As String = String.Empty
        Dim lFromParameterName As String = String.Empty
        Dim lToParameterName As String = String.Empty

        Select Case pType
            Case ExecutionQueryType.Count
                lBaseQuery = "SELECT COUNT(*) FROM [ExecutionCalendar_PastTaskExecutions] WHERE"
            Case ExecutionQueryType.Entities
                lBaseQuery = "SELECT [Id], [Type], [Content], [StartDateTimeUtc], [EndDateTimeUtc], [Result] FROM [ExecutionCalendar_PastTaskExecutions] WHERE"
        End Select

        ' The bounds are converted to UTC before binding and cast to INTEGER in SQL, to compare
        ' with the integer columns that ReloadMonthViews reads back as ticks.
        lFilterConditionQueryParameters.Add(ConvertToUtc(pFromDateTimeLcl))
        lFromParameterName = "CAST(@Parameter" & lFilterConditionQueryParameters.Count.ToString & " AS INTEGER)"
        lFilterConditionQueryParameters.Add(ConvertToUtc(pToDateTimeLcl))
        lToParameterName = "CAST(@Parameter" & lFilterConditionQueryParameters.Count.ToString & " AS INTEGER)"
        ' Three overlap cases: the run lies inside the window, spans its end, or spans its start.
        ' Together they cover every run touching the window, including a run longer than the whole
        ' window.
        lBaseQuery = lBaseQuery & " (([StartDateTimeUtc]>=" & lFromParameterName & " AND [EndDateTimeUtc]<=" & lToParameterName & ")" &
                                  " OR ([StartDateTimeUtc]<=" & lToParameterName & " AND [EndDateTimeUtc]>=" & lToParameterName & ")" &
                                  " OR ([StartDateTimeUtc]<=" & lFromParameterName & " AND [EndDateTimeUtc]>=" & lFromParameterName & "))"

        lFilteredUsers.AddRange(Filter.FilteredUsers)
        ' With the Own scope, or for a non-administrator under DependingOnUserType, the user
        ' list is always replaced by the current user. Whatever users were chosen, this limits
        ' the rows to the current user's own runs.
        If DisplayScope = ExecutionDataDisplayScope.Own OrElse (DisplayScope = ExecutionDataDisplayScope.DependingOnUserType AndAlso ServiceRequestContext.User.Type <> UserType.Administrator) Then
            lFilteredUsers.Clear()
            lFilteredUsers.Add(ServiceRequestContext.User)
        End If
        ' One user gives an equality test and several give an IN list. An empty list adds no user
        ' condition, so every user's runs match.
        If lFilteredUsers.Count <> 0 Then
            If lFilteredUsers.Count = 1 Then
                lFilterConditionQueryParameters.Add(lFilteredUsers.First.Id)
                lUserFilterConditionQuery = " AND [User]=@Parameter" & lFilterConditionQueryParameters.Count.ToString
            Else
                lUserFilterConditionQuery = String.Empty
                For Each lUser In lFilteredUsers
                    If lUserFilterConditionQuery <> String.Empty Then lUserFilterConditionQuery = lUserFilterConditionQuery & ","
                    lFilterConditionQueryParameters.Add(lUser.Id)
                    lUserFilterConditionQuery = lUserFilterConditionQuery & "@Parameter" & lFilterConditionQueryParameters.Count.ToString
                Next
                lUserFilterConditionQuery = " AND [User] In (" & lUserFilterConditionQuery & ")"
            End If
            lBaseQuery = lBaseQuery & lUserFilterConditionQuery
        End If

        ' An empty workspace filter falls back to all available workspaces, so runs stay limited
        ' to what the caller allowed. No workspace condition is added only when that set is empty
        ' too.
        If Filter.FilteredWorkspaces.Count = 0 Then
            lFilteredWorkspaces.AddRange(AvailableWorkspaces)
        Else
            lFilteredWorkspaces.AddRange(Filter.FilteredWorkspaces)
        End If
        If lFilteredWorkspaces.Count > 0 Then
            If lFilteredWorkspaces.Count = 1 Then
                lFilterConditionQueryParameters.Add(lFilteredWorkspaces.First.Id)
                lWorkspaceFilterConditionQuery = " AND [Workspace]=@Parameter" & lFilterConditionQueryParameters.Count.ToString
            Else
                lWorkspaceFilterConditionQuery = String.Empty
                For Each lWorkspace In lFilteredWorkspaces
                    If lWorkspaceFilterConditionQuery <> String.Empty Then lWorkspaceFilterConditionQuery = lWorkspaceFilterConditionQuery & ","
                    lFilterConditionQueryParameters.Add(lWorkspace.Id)
                    lWorkspaceFilterConditionQuery = lWorkspaceFilterConditionQuery & "@Parameter" & lFilterConditionQueryParameters.Count.ToString
                Next
                lWorkspaceFilterConditionQuery = " AND [Workspace] In (" & lWorkspaceFilterConditionQuery & ")"
            End If
            lBaseQuery = lBaseQuery & lWorkspaceFilterConditionQuery
        End If

        ' Reports and tasks follow the same pattern but have no fallback: an empty list means no
        ' condition on that column.
        If Filter.FilteredReports.Count > 0 Then
            Dim lReportFilterConditionQuery As String = String.Empty
            If Filter.FilteredReports.Count = 1 Then
                lFilterConditionQueryParameters.Add(Filter.FilteredReports.First.Id)
                lReportFilterConditionQuery = " AND [Report]=@Parameter" & lFilterConditionQueryParameters.Count.ToString
            Else
                lReportFilterConditionQuery = String.Empty
                For Each lReport In Filter.FilteredReports
                    If lReportFilterConditionQuery <> String.Empty Then lReportFilterConditionQuery = lReportFilterConditionQuery & ","
                    lFilterConditionQueryParameters.Add(lReport.Id)
                    lReportFilterConditionQuery = lReportFilterConditionQuery & "@Parameter" & lFilterConditionQueryParameters.Count.ToString
                Next
                lReportFilterConditionQuery = " AND [Report] In (" & lReportFilterConditionQuery & ")"
            End If
            lBaseQuery = lBaseQuery & lReportFilterConditionQuery
        End If

        If Filter.FilteredTasks.Count > 0 Then
            Dim lTasksFilterConditionQuery As String = String.Empty
            If Filter.FilteredTasks.Count = 1 Then
                lFilterConditionQueryParameters.Add(Filter.FilteredTasks.First.Id)
                lTasksFilterConditionQuery = " AND [Task]=@Parameter" & lFilterConditionQueryParameters.Count.ToString
            Else
                lTasksFilterConditionQuery = String.Empty
                For Each lTask In Filter.FilteredTasks
                    If lTasksFilterConditionQuery <> String.Empty Then lTasksFilterConditionQuery = lTasksFilterConditionQuery & ","
                    lFilterConditionQueryParameters.Add(lTask.Id)
                    lTasksFilterConditionQuery = lTasksFilterConditionQuery & "@Parameter" & lFilterConditionQueryParameters.Count.ToString
                Next
                lTasksFilterConditionQuery = " AND [Task] In (" & lTasksFilterConditionQuery & ")"
            End If
            lBaseQuery = lBaseQuery & lTasksFilterConditionQuery
        End If

        Return New ExecutionCalendarFilterQuery(lBaseQuery, lFilterConditionQueryParameters.ToArray)
    End Function

    ''' <summary>
    ''' Maps a result to its colour for day-view items. Any result other than Success, Failed,
    ''' Aborted or Skipped throws, which stops ReloadDayView.
    ''' </summary>
    Private Function GetColor(ByVal pExecution As PastTaskExecution) As Drawing.Color
        Select Case pExecution.Result
            Case PastTaskExecution.PastTaskExecutionResult.Success
                Return SuccessColor
            Case PastTaskExecution.PastTaskExecutionResult.Failed, PastTaskExecution.PastTaskExecutionResult.Aborted
                Return FailedOrAbortedColor
            Case PastTaskExecution.PastTaskExecutionResult.Skipped
                Return SkippedColor
            Case Else
                Throw New Exception("The color for a past task execution with a result Of '" & pExecution.Result.ToString & "' could not be determined.")
        End Select
    End Function
    ''' <summary>
    ''' Every conversion in this class uses the signed-in user's time zone, so both the SQL window
    ''' and the displayed times follow that user's settings.
    ''' </summary>
    Private Function GetTimeZone() As TimeZoneInfo
        Return ServiceRequestContext.User.TimeZone
    End Function
    Private Function ConvertToLcl(ByVal pDateTimeUtc As Date) As Date
        Return DateTimeSupporter.ConvertToLcl(pDateTimeUtc, GetTimeZone)
    End Function
    Private Function ConvertToUtc(ByVal pDateTimeLcl As Date) As Date
        Return DateTimeSupporter.ConvertToUtc(pDateTimeLcl, GetTimeZone)
    End Function
    ''' <summary>
    ''' Builds the text smallest unit first, then prepends minutes and hours, each followed by a
    ''' space, so the result ends in a space. Seconds appear when nonzero or when hours and minutes
    ''' are both zero, so a 0-second run still shows "0" and the seconds word. For 1 h 0 min 5 s,
    ''' the hour part comes first, then the seconds. Whole days are dropped because TimeSpan.Hours
    ''' only covers 0 to 23.
    ''' </summary>
    Private Function GetDurationText(ByVal pExecution As PastTaskExecution) As String
        Dim lDurationText As String = String.Empty
        Dim lDuration As TimeSpan = Nothing

        lDuration = pExecution.Duration
        If lDuration.Seconds > 0 OrElse (lDuration.Hours = 0 AndAlso lDuration.Minutes = 0) Then lDurationText = lDuration.Seconds.ToString & Space(1) & ServiceRequestContext.LanguageDictionary.Localize("[@Core.Phrase.TimeSpanCode.Seconds@]") & Space(1)
        If lDuration.Minutes > 0 Then
            ' Two or more takes the plural phrase key, and exactly one takes the singular.
            If lDuration.Minutes >= 2 Then
                lDurationText = lDuration.Minutes.ToString & Space(1) & ServiceRequestContext.LanguageDictionary.Localize("[@Core.Phrase.TimeSpanCode.Minutes@]") & Space(1) & lDurationText
            Else
                lDurationText = lDuration.Minutes.ToString & Space(1) & ServiceRequestContext.LanguageDictionary.Localize("[@Core.Phrase.TimeSpanCode.Minute@]") & Space(1) & lDurationText
            End If
        End If
        If lDuration.Hours > 0 Then
            If lDuration.Hours >= 2 Then
                lDurationText = lDuration.Hours.ToString & Space(1) & ServiceRequestContext.LanguageDictionary.Localize("[@Core.Phrase.TimeSpanCode.Hours@]") & Space(1) & lDurationText
            Else
                lDurationText = lDuration.Hours.ToString & Space(1) & ServiceRequestContext.LanguageDictionary.Localize("[@Core.Phrase.TimeSpanCode.Hour@]") & Space(1) & lDurationText
            End If
        End If

        Return lDurationText
    End Function

    ''' <summary>
    ''' Date.MaxValue means "no selection", and the first view holding a real selection wins. If
    ''' none has one, view 3's value is returned as is, which may be Date.MaxValue.
    ''' </summary>
    Private Function GetSelectedDay() As Date
        If MonthViewGroup_MonthView1.SelectedDay <> Date.MaxValue Then
            Return MonthViewGroup_MonthView1.SelectedDay
        ElseIf MonthViewGroup_MonthView2.SelectedDay <> Date.MaxValue Then
            Return MonthViewGroup_MonthView2.SelectedDay
        Else
            Return MonthViewGroup_MonthView3.SelectedDay
        End If
    End Function

    ''' <summary>
    ''' Keeps views 2 and 3 one and two months after view 1, then recolours. The day view is left
    ''' alone because the selection does not change here.
    ''' </summary>
    Private Sub MonthViewGroup_MonthView1_MonthChanged()
        MonthViewGroup_MonthView2.Month = MonthViewGroup_MonthView1.Month.GetMonthAfter
        MonthViewGroup_MonthView3.Month = MonthViewGroup_MonthView2.Month.GetMonthAfter
        ReloadMonthViews()
    End Sub
    ''' <summary>
    ''' Clears the other two selections so only one view shows a selected day. The guard skips the
    ''' reload when this view is itself being cleared to Date.MaxValue by a sibling handler.
    ''' </summary>
    Private Sub MonthViewGroup_MonthView1_SelectedDayChanged()
        If MonthViewGroup_MonthView1.SelectedDay <> Date.MaxValue Then
            MonthViewGroup_MonthView2.SelectedDay = Date.MaxValue
            MonthViewGroup_MonthView3.SelectedDay = Date.MaxValue
            ReloadDayView()
        End If
    End Sub
    Private Sub MonthViewGroup_MonthView2_SelectedDayChanged()
        If MonthViewGroup_MonthView2.SelectedDay <> Date.MaxValue Then
            MonthViewGroup_MonthView1.SelectedDay = Date.MaxValue
            MonthViewGroup_MonthView3.SelectedDay = Date.MaxValue
            ReloadDayView()
        End If
    End Sub
    Private Sub MonthViewGroup_MonthView3_SelectedDayChanged()
        If MonthViewGroup_MonthView3.SelectedDay <> Date.MaxValue Then
            MonthViewGroup_MonthView1.SelectedDay = Date.MaxValue
            MonthViewGroup_MonthView2.SelectedDay = Date.MaxValue
            ReloadDayView()
        End If
    End Sub

    ''' <summary>
    ''' pSender is the item id set in ReloadDayView, the execution's Guid as text, used to load and
    ''' show that execution.
    ''' </summary>
    Private Sub DayViewGroup_DayView_ItemClicked(ByVal pSender As String)
        Page.DisplayWindow(New Window(New PastTaskExecutionSheet(RuntimeContext.Repository.QueryEntity(Of PastTaskExecution)(New Guid(pSender))), Nothing))
    End Sub

    ''' <summary>
    ''' pData identifies the clicked row. Its Tag holds the entity, whose runtime type picks the
    ''' filter list to remove it from. The table is refreshed first, then both calendar views are
    ''' requeried.
    ''' </summary>
    Private Sub FilterPaneGroup_CurrentFiltersTableCellButtonClicked(ByVal pSender As String, ByVal pData As String)
        Dim lEntity As Entity = Nothing

        Select Case pSender
            Case "Remove"
                lEntity = FilterPaneGroup_CurrentFiltersTable.GetRow(pData).Tag
                If TypeOf lEntity Is Workspace Then Filter.FilteredWorkspaces.Remove(lEntity)
                If TypeOf lEntity Is User Then Filter.FilteredUsers.Remove(lEntity)
                If TypeOf lEntity Is Report Then Filter.FilteredReports.Remove(lEntity)
                If TypeOf lEntity Is Task Then Filter.FilteredTasks.Remove(lEntity)
                ReloadFilters()
                ReloadMonthViews()
                ReloadDayView()
        End Select
    End Sub

    ''' <summary>
    ''' A two-step choice: the first window picks an entity type, passed back in its result Tag, and
    ''' a browser for that type then opens. The workspace, report and task browsers receive
    ''' AvailableWorkspaces, but the user browser does not. A cancel at either step leaves the
    ''' filter unchanged.
    ''' </summary>
    Private Sub FilterPaneGroup_AddFilterButton_Clicked(ByVal pSender As String)
        Page.DisplayWindow(BrowserSheet.CreateExecutionCalendarFilterEntityTypeBrowserWindow(
            Sub(pTypeQueryResult As Window.WindowResult)
                If Not pTypeQueryResult.HasBeenCancelled Then
                    Select Case pTypeQueryResult.Tag
                        Case GetType(Workspace)
                            Page.DisplayWindow(BrowserSheet.CreateWorkspaceBrowserWindow(AvailableWorkspaces,
                                Sub(pWorkspaceQueryResult As Window.WindowResult)
                                    If Not pWorkspaceQueryResult.HasBeenCancelled Then
                                        ' The chosen entity arrives in the result Tag and is
                                        ' appended to the matching list before all three views
                                        ' reload.
                                        Filter.FilteredWorkspaces.Add(pWorkspaceQueryResult.Tag)
                                        ReloadMonthViews()
                                        ReloadDayView()
                                        ReloadFilters()
                                    End If
                                End Sub))
                        Case GetType(User)
                            Page.DisplayWindow(BrowserSheet.CreateUserBrowserWindow(
                                Sub(pUserQueryResult As Window.WindowResult)
                                    If Not pUserQueryResult.HasBeenCancelled Then
                                        Filter.FilteredUsers.Add(pUserQueryResult.Tag)
                                        ReloadMonthViews()
                                        ReloadDayView()
                                        ReloadFilters()
                                    End If
                                End Sub))
                        Case GetType(Report)
                            Page.DisplayWindow(BrowserSheet.CreateReportBrowserWindow(AvailableWorkspaces,
                                Sub(pReportQueryResult As Window.WindowResult)
                                    If Not pReportQueryResult.HasBeenCancelled Then
                                        Filter.FilteredReports.Add(pReportQueryResult.Tag)
                                        ReloadMonthViews()
                                        ReloadDayView()
                                        ReloadFilters()
                                    End If
                                End Sub))
                        Case GetType(Task)
                            Page.DisplayWindow(BrowserSheet.CreateTaskBrowserWindow(AvailableWorkspaces,
                                Sub(pTaskQueryResult As Window.WindowResult)
                                    If Not pTaskQueryResult.HasBeenCancelled Then
                                        Filter.FilteredTasks.Add(pTaskQueryResult.Tag)
                                        ReloadMonthViews()
                                        ReloadDayView()
                                        ReloadFilters()
                                    End If
                                End Sub))
                    End Select
                End If
            End Sub))
    End Sub

End Class
End Namespace
