' Draws a one-month calendar. A header holds previous and next buttons, the localized month name
' and year, and a row of weekday labels; below it comes one row of day buttons per week. Assigning
' Month or SelectedDay stores the value, rebuilds the whole grid in ReloadData and then raises
' MonthChanged or SelectedDayChanged. The navigation buttons move the parent's Month by one, and
' clicking a day button sets SelectedDay from its day number. Colors assigned per date live in a
' dictionary that RefreshColors reapplies after every rebuild or color change.
Imports System.Drawing

Namespace Ui
  Partial Friend Class MonthView
    Inherits Control

#Region "Component classes"

    ''' <summary>
    ''' Header built from two horizontal containers. The first holds the previous button, the title
    ''' label and the next button in that order, and the second holds the weekday labels. The three
    ''' accessors below depend on that order.
    ''' </summary>
    Private Class MonthViewHeader
      Inherits Control

      Private ReadOnly Property NavigateToPreviousMonthButton As Button
        Get
          NavigateToPreviousMonthButton = ChildComponents.First().CastAs(Of Container)().Components.First().CastAs(Of Button)()
        End Get
      End Property

      Private ReadOnly Property TitleLabel As Label
        Get
          TitleLabel = ChildComponents.First().CastAs(Of Container)().Components(1).CastAs(Of Label)()
        End Get
      End Property

      Private ReadOnly Property NavigateToNextMonthButton As Button
        Get
          NavigateToNextMonthButton = ChildComponents.First().CastAs(Of Container)().Components.Last().CastAs(Of Button)()
        End Get
      End Property

      Friend Property Title As String
        Get
          Title = TitleLabel.Text
        End Get
        Set(ByVal pValue As String)
          TitleLabel.Text = pValue
        End Set
      End Property

      ''' <summary>
      ''' The getter reads only the next button's visibility; the setter keeps both buttons in step.
      ''' </summary>
      Friend Property AllowNavigation As Boolean
        Get
          AllowNavigation = NavigateToNextMonthButton.Visible
        End Get
        Set(ByVal pValue As Boolean)
          NavigateToNextMonthButton.Visible = pValue
          NavigateToPreviousMonthButton.Visible = pValue
        End Set
      End Property

      Friend Sub New()
        ' The weekday row uses ColumnSpacing, like the week rows below, and each label gets
        ' ColumnWidth, so weekday labels line up with the columns of day buttons.
        ChildComponents.AddItems(New Container(ComponentLength.FromPercentage(100), ComponentLength.FromAutomatic(), ControlStackDirection.Horizontal, 5, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Center), _
                                 New Container(ComponentLength.FromPercentage(100), ComponentLength.FromAutomatic(), ControlStackDirection.Horizontal, ColumnSpacing, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Center))

        ChildComponents.First().CastAs(Of Container)().Components _
                       .AddItems(New Button(Symbol.GoToPrevious, "Click this button to navigate to the previous month."), _
                                 New Label(), _
                                 New Button(Symbol.GoToNext, "Click this button to navigate to the next month."))

        With TitleLabel
          .Width = ComponentLength.FromPercentage(100)
          .HorizontalAlignment = HorizontalTextAlignment.Center
          .VerticalAlignment = ControlVerticalAlignment.Center
        End With
        TitleLabel.CustomCssClassName = "Base_MonthView_Styles_Header_Title"

        ' Weekday labels follow the order returned by the user's GetDaysOfWeek. ReloadData starts
        ' each week on the culture's FirstDayOfWeek, so the labels match the columns only when the
        ' two agree.
        For Each lDayOfWeek As DayOfWeek In Services.ServiceRequestContext.User.GetDaysOfWeek()
          With ChildComponents.Last().CastAs(Of Container)().Components.AddItem(New Label()).CastAs(Of Label)()
            .Width = ComponentLength.FromAbsolute(ColumnWidth)
            .HorizontalAlignment = HorizontalTextAlignment.Center
            .CustomCssClassName = "Base_MonthView_Styles_Header_DayOfWeek"
            .Text = Localization.LocalizationSupporter.GetLocalizedDayOfWeekCode(lDayOfWeek)
          End With
        Next

        AddHandler NavigateToPreviousMonthButton.Clicked, AddressOf NavigateToPreviousMonthButton_Clicked
        AddHandler NavigateToNextMonthButton.Clicked, AddressOf NavigateToNextMonthButton_Clicked
      End Sub

      Friend Overrides Function GetBoxWidth() As ComponentLength
        GetBoxWidth = ComponentLength.FromAbsolute(TotalWidth)
      End Function

      Friend Overrides Function GetBoxHeight() As ComponentLength
        GetBoxHeight = ComponentLength.FromAutomatic()
      End Function

      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        GetBoxStackDirection = ControlStackDirection.Vertical
      End Function

      Protected Overrides Function GetBoxStackSpacing() As Double
        GetBoxStackSpacing = ColumnSpacing
      End Function

      Protected Overrides Function GetBoxCustomCssStyleProperties() As Web.CssStylePropertyCollection
        GetBoxCustomCssStyleProperties = New Web.CssStylePropertyCollection(MyBase.GetBoxCustomCssStyleProperties(), Web.CssStylePaddingBottomProperty.FromPixels(5))
      End Function

      ''' <summary>
      ''' Moves the parent MonthView one month back through its Month setter, which rebuilds the
      ''' grid and raises MonthChanged.
      ''' </summary>
      Private Sub NavigateToPreviousMonthButton_Clicked(ByVal pSender As String)
        Me.GetParent(Of MonthView)().Month = Me.GetParent(Of MonthView)().Month.GetMonthBefore()
      End Sub

      Private Sub NavigateToNextMonthButton_Clicked(ByVal pSender As String)
        Me.GetParent(Of MonthView)().Month = Me.GetParent(Of MonthView)().Month.GetMonthAfter()
      End Sub
    End Class

    ''' <summary>
    ''' One calendar row. ReloadData fills it with seven day buttons laid out horizontally.
    ''' </summary>
    Private Class MonthViewWeek
      Inherits Control

      Public Sub New()
      End Sub

      Friend Overrides Function GetBoxWidth() As ComponentLength
        GetBoxWidth = ComponentLength.FromAbsolute(TotalWidth)
      End Function

      Friend Overrides Function GetBoxHeight() As ComponentLength
        GetBoxHeight = ComponentLength.FromAutomatic()
      End Function

      Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
        GetBoxStackDirection = ControlStackDirection.Horizontal
      End Function

      Protected Overrides Function GetBoxStackSpacing() As Double
        GetBoxStackSpacing = ColumnSpacing
      End Function
    End Class

#End Region

    Friend Event MonthChanged()
    Friend Event SelectedDayChanged()

    ''' <summary>
    ''' Shared sizes in pixels used by the header, the week rows and the day buttons, so all columns
    ''' line up.
    ''' </summary>
    Private Shared _ColumnWidth As Double = 26
    Private Shared _ColumnSpacing As Double = 5

    ''' <summary>
    ''' Defaults to the current month. The grid is built only once Month or SelectedDay is assigned,
    ''' because the constructor does not call ReloadData.
    ''' </summary>
    Private m_Month As New Data.Month(Date.Today)
    ''' <summary>
    ''' Date.MaxValue stands for no selection. Out-of-month buttons also carry it as their Tag.
    ''' </summary>
    Private m_SelectedDay As Date = Date.MaxValue
    ''' <summary>
    ''' Per-date text colors. Keys are compared as full Date values against each button's Tag.
    ''' </summary>
    Private ReadOnly _ColorsByDay As New Dictionary(Of Date, Color)

    Private ReadOnly Property Header As MonthViewHeader
      Get
        Header = ChildComponents.First().CastAs(Of MonthViewHeader)()
      End Get
    End Property

    Private ReadOnly Property WeekContainer As Container
      Get
        WeekContainer = ChildComponents.Last().CastAs(Of Container)()
      End Get
    End Property

    Private Shared ReadOnly Property ColumnWidth As Double
      Get
        ColumnWidth = _ColumnWidth
      End Get
    End Property

    Private Shared ReadOnly Property ColumnSpacing As Double
      Get
        ColumnSpacing = _ColumnSpacing
      End Get
    End Property

    Private Shared ReadOnly Property TotalWidth As Double
      Get
        ' Seven columns with six gaps between them: 7 × 26 + 6 × 5 = 212 pixels with the default
        ' sizes.
        TotalWidth = (7 * ColumnWidth) + (6 * ColumnSpacing)
      End Get
    End Property

    Friend Property Month As Data.Month
      Get
        Month = m_Month
      End Get
      Set(ByVal pValue As Data.Month)
        m_Month = pValue

        ReloadData()

        RaiseEvent MonthChanged()
      End Set
    End Property

    Private _Weeks As ComponentCollection(Of MonthViewWeek) = Nothing
    Private ReadOnly Property Weeks As ComponentCollection(Of MonthViewWeek)
      Get
        Weeks = _Weeks
      End Get
    End Property

    Private ReadOnly Property ColorsByDay As Dictionary(Of Date, Color)
      Get
        ColorsByDay = _ColorsByDay
      End Get
    End Property

    Friend Property AllowNavigation As Boolean
      Get
        AllowNavigation = Header.AllowNavigation
      End Get
      Set(ByVal pValue As Boolean)
        Header.AllowNavigation = pValue
      End Set
    End Property

    Friend Property SelectedDay As Date
      Get
        SelectedDay = m_SelectedDay
      End Get
      Set(ByVal pValue As Date)
        m_SelectedDay = pValue

        ReloadData()

        RaiseEvent SelectedDayChanged()
      End Set
    End Property

    Friend Sub New()
      ChildComponents.AddItems(New MonthViewHeader(), _
                               New Container(ComponentLength.FromPercentage(100), ComponentLength.FromAutomatic(), ControlStackDirection.Vertical, 5, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top))
      ' Weeks is built over the week container's components and is the collection that ReloadData
      ' clears and fills.
      _Weeks = New ComponentCollection(Of MonthViewWeek)(WeekContainer.Components)
    End Sub

    Friend Overrides Function GetBoxWidth() As ComponentLength
      GetBoxWidth = ComponentLength.FromAbsolute(TotalWidth)
    End Function

    Friend Overrides Function GetBoxHeight() As ComponentLength
      GetBoxHeight = ComponentLength.FromAutomatic()
    End Function

    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      GetBoxStackDirection = ControlStackDirection.Vertical
    End Function

    Protected Overrides Function GetBoxStackSpacing() As Double
      GetBoxStackSpacing = 0
    End Function

    Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
      Return ControlHorizontalAlignment.Left
    End Function

    Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
      Return ControlVerticalAlignment.Top
    End Function

    Private Sub ReloadData()
      Dim lDayButton As Ui.Button = Nothing
      Dim lFirstDayOfWeeksDate As Date = Date.MinValue
      Dim lWeek As MonthViewWeek = Nothing
      Dim lCurrentDayOfWeeksDate As Date = Date.MinValue
      Dim lLastDayOfMonth As Date = Date.MinValue

      ' The title is the localized month name, a space and the year padded to four digits.
      Header.Title = Localization.LocalizationSupporter.GetLocalizedMonthName(Month.Month) & Space(1) & Month.Year.ToString("0000")

      Dim lFirstDayOfMonth As Date = Month.GetFirstDay()
      lLastDayOfMonth = Month.GetLastDay()

      lFirstDayOfWeeksDate = lFirstDayOfMonth
      ' Steps back from the 1st to the culture's first day of the week. If the 1st is a Wednesday
      ' and weeks start on Monday, it steps back two days, so the first row begins with two blank,
      ' disabled buttons.
      Do Until lFirstDayOfWeeksDate.DayOfWeek = Services.ServiceRequestContext.User.Culture.DateTimeFormat.FirstDayOfWeek
        lFirstDayOfWeeksDate = lFirstDayOfWeeksDate.AddDays(-1)
      Loop

      ' Generate the day buttons
      Weeks.Clear()
      lCurrentDayOfWeeksDate = lFirstDayOfWeeksDate
      Do
        ' A new row starts at each first day of the week. The loop ends at the first such day
        ' after the month's last day, so every row holds seven buttons and the last row is filled
        ' out with days of the following month.
        If lCurrentDayOfWeeksDate.DayOfWeek = Services.ServiceRequestContext.User.Culture.DateTimeFormat.FirstDayOfWeek Then
          If lCurrentDayOfWeeksDate > lLastDayOfMonth Then Exit Do
          lWeek = New MonthViewWeek()
          Weeks.Add(lWeek)
        End If

        lDayButton = New Button(lCurrentDayOfWeeksDate.Day.ToString(), String.Empty)
        lDayButton.CustomCssClassName = "Base_MonthView_Styles_DayButton"
        lDayButton.Width = ComponentLength.FromAbsolute(ColumnWidth)
        lDayButton.HorizontalAlignment = ControlHorizontalAlignment.Right

        ' Only days of the shown month are clickable. They carry the invariant day number as Key,
        ' their Date as Tag, and the selected style when they equal SelectedDay. Other days are
        ' blanked, disabled and tagged with Date.MaxValue.
        If lCurrentDayOfWeeksDate.Month = Month.Month Then
          If lCurrentDayOfWeeksDate = SelectedDay Then lDayButton.CustomCssClassName = "Base_MonthView_Styles_DayButton_Selected"
          lDayButton.Key = lCurrentDayOfWeeksDate.Day.ToString(System.Globalization.CultureInfo.InvariantCulture)
          lDayButton.Tag = lCurrentDayOfWeeksDate
          AddHandler lDayButton.Clicked, AddressOf DayButton_Clicked
        Else
          lDayButton.Caption = String.Empty
          lDayButton.Enabled = False
          lDayButton.Tag = Date.MaxValue
        End If

        ' lWeek is set before the first button is added, because the walk starts on a first day of
        ' the week and that creates the first row.
        lWeek.ChildComponents.Add(lDayButton)
        lCurrentDayOfWeeksDate = lCurrentDayOfWeeksDate.AddDays(1)
      Loop

      ' Refresh the colors
      RefreshColors()
    End Sub

    ''' <summary>
    ''' Forgets every assigned color and strips the styling from the current buttons.
    ''' </summary>
    Friend Sub ClearColors()
      ColorsByDay.Clear()
      RefreshColors()
    End Sub

    Friend Sub AssignColor(ByVal pDay As Date, ByVal pColor As Color)
      ' Indexer assignment replaces an existing color for the same date instead of throwing.
      ColorsByDay(pDay) = pColor
      RefreshColors()
    End Sub

    Private Sub RefreshColors()
      Dim lDefaultFontColor As Color = Color.Empty

      For Each lWeek As MonthViewWeek In Weeks
        For Each lDayButton As Button In lWeek.ChildComponents
          ' Old color and bold settings are removed first, so a date whose color was cleared
          ' returns to normal styling.
          lDayButton.CustomCssStyleProperties.RemoveOf(Of Web.CssStyleColorProperty)()
          lDayButton.CustomCssStyleProperties.RemoveOf(Of Web.CssStyleFontWeightProperty)()

          ' Every button's Tag is a Date set in ReloadData, so the DirectCast holds. Buttons whose
          ' date has a color are drawn in that color and in bold.
          If ColorsByDay.ContainsKey(DirectCast(lDayButton.Tag, Date)) Then
            lDayButton.CustomCssStyleProperties.Add(Web.CssStyleColorProperty.FromColor(ColorsByDay(DirectCast(lDayButton.Tag, Date))))
            lDayButton.CustomCssStyleProperties.Add(Web.CssStyleFontWeightProperty.FromBold())
          End If
        Next
      Next
    End Sub

    Private Sub DayButton_Clicked(ByVal pSender As String)
      ' The sender string is parsed as an invariant-culture day number, which in-month buttons
      ' carry as Key, and turned into a date of the current Month. Setting SelectedDay rebuilds
      ' the grid to move the selected style.
      SelectedDay = Month.GetDay(Convert.ToInt32(pSender, System.Globalization.CultureInfo.InvariantCulture))
    End Sub
  End Class
End Namespace
