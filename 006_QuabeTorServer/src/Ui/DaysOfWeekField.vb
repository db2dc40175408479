' Lets the user pick any set of weekdays through seven checkboxes, each followed by a short day
' label. The fourteen children alternate checkbox and label from Monday to Sunday. Every accessor
' reads its child by position, so the constructor's argument order and these indices must change
' together. Value converts between the checkbox states and an array of DayOfWeek values in both
' directions.
Namespace Ui
Friend Class DaysOfWeekField
  Inherits InputField

#Region "Private Properties"
  ''' <summary>
  ''' A day's checkbox sits at index 2k and its label at 2k+1, counting Monday as k = 0 and Sunday
  ''' as k = 6.
  ''' </summary>
  Private ReadOnly Property MondayInput As CheckboxInput
    Get
      Return FieldComponents(0).CastAs(Of CheckboxInput)()
    End Get
  End Property
  Private ReadOnly Property MondayLabel As Label
    Get
      Return FieldComponents(1).CastAs(Of Label)
    End Get
  End Property
  Private ReadOnly Property TuesdayInput As CheckboxInput
    Get
      Return FieldComponents(2).CastAs(Of CheckboxInput)()
    End Get
  End Property
  Private ReadOnly Property TuesdayLabel As Label
    Get
      Return FieldComponents(3).CastAs(Of Label)
    End Get
  End Property
  Private ReadOnly Property WednesdayInput As CheckboxInput
    Get
      Return FieldComponents(4).CastAs(Of CheckboxInput)()
    End Get
  End Property
  Private ReadOnly Property WednesdayLabel As Label
    Get
      Return FieldComponents(5).CastAs(Of Label)
    End Get
  End Property
  Private ReadOnly Property ThursdayInput As CheckboxInput
    Get
      Return FieldComponents(6).CastAs(Of CheckboxInput)()
    End Get
  End Property
  Private ReadOnly Property ThursdayLabel As Label
    Get
      Return FieldComponents(7).CastAs(Of Label)
    End Get
  End Property
  Private ReadOnly Property FridayInput As CheckboxInput
    Get
      Return FieldComponents(8).CastAs(Of CheckboxInput)()
    End Get
  End Property
  Private ReadOnly Property FridayLabel As Label
    Get
      Return FieldComponents(9).CastAs(Of Label)
    End Get
  End Property
  Private ReadOnly Property SaturdayInput As CheckboxInput
    Get
      Return FieldComponents(10).CastAs(Of CheckboxInput)()
    End Get
  End Property
  Private ReadOnly Property SaturdayLabel As Label
    Get
      Return FieldComponents(11).CastAs(Of Label)
    End Get
  End Property
  Private ReadOnly Property SundayInput As CheckboxInput
    Get
      Return FieldComponents(12).CastAs(Of CheckboxInput)()
    End Get
  End Property
  Private ReadOnly Property SundayLabel As Label
    Get
      Return FieldComponents(13).CastAs(Of Label)
    End Get
  End Property
#End Region

#Region "Internal Properties"
  Friend Property Value As DayOfWeek()
    Get
      ' The array lists days from Monday to Sunday, not in DayOfWeek numeric order, where Sunday
      ' is 0. With Sunday and Monday checked, the result is {Monday, Sunday}. If nothing is
      ' checked, the result is an empty array.
      Dim vList As New List(Of DayOfWeek)
      If MondayInput.Checked Then vList.Add(DayOfWeek.Monday)
      If TuesdayInput.Checked Then vList.Add(DayOfWeek.Tuesday)
      If WednesdayInput.Checked Then vList.Add(DayOfWeek.Wednesday)
      If ThursdayInput.Checked Then vList.Add(DayOfWeek.Thursday)
      If FridayInput.Checked Then vList.Add(DayOfWeek.Friday)
      If SaturdayInput.Checked Then vList.Add(DayOfWeek.Saturday)
      If SundayInput.Checked Then vList.Add(DayOfWeek.Sunday)
      Return vList.ToArray
    End Get
    Set(ByVal value As DayOfWeek())
      ' Every checkbox is assigned, so days absent from value are cleared. An empty array unchecks
      ' all seven, and repeated entries have no further effect. The array must not be Nothing.
      MondayInput.Checked = value.Contains(DayOfWeek.Monday)
      TuesdayInput.Checked = value.Contains(DayOfWeek.Tuesday)
      WednesdayInput.Checked = value.Contains(DayOfWeek.Wednesday)
      ThursdayInput.Checked = value.Contains(DayOfWeek.Thursday)
      FridayInput.Checked = value.Contains(DayOfWeek.Friday)
      SaturdayInput.Checked = value.Contains(DayOfWeek.Saturday)
      SundayInput.Checked = value.Contains(DayOfWeek.Sunday)
    End Set
  End Property
#End Region

#Region "Constructors"
  Friend Sub New(pTitle As String)
    ' The arguments alternate checkbox and label seven times, which is the order the index-based
    ' accessors expect.
    MyBase.New(pTitle, New CheckboxInput,
                       New Label, New CheckboxInput,
                       New Label, New CheckboxInput,
                       New Label, New CheckboxInput,
                       New Label, New CheckboxInput,
                       New Label, New CheckboxInput,
                       New Label, New CheckboxInput,
                       New Label)
    MondayLabel.Text = "Mon"
    ' Each label gets 100 / 7, about 14.29 percent, so the seven labels split the width equally.
    MondayLabel.Width = ComponentLength.FromPercentage(100 / 7)
    MondayLabel.CustomCssClassName = "Base_DaysOfWeekField_DayOfWeekLabel"
    TuesdayLabel.Text = "Tue"
    TuesdayLabel.Width = ComponentLength.FromPercentage(100 / 7)
    TuesdayLabel.CustomCssClassName = "Base_DaysOfWeekField_DayOfWeekLabel"
    WednesdayLabel.Text = "Wed"
    WednesdayLabel.Width = ComponentLength.FromPercentage(100 / 7)
    WednesdayLabel.CustomCssClassName = "Base_DaysOfWeekField_DayOfWeekLabel"
    ThursdayLabel.Text = "Thu"
    ThursdayLabel.Width = ComponentLength.FromPercentage(100 / 7)
    ThursdayLabel.CustomCssClassName = "Base_DaysOfWeekField_DayOfWeekLabel"
    FridayLabel.Text = "Fri"
    FridayLabel.Width = ComponentLength.FromPercentage(100 / 7)
    FridayLabel.CustomCssClassName = "Base_DaysOfWeekField_DayOfWeekLabel"
    SaturdayLabel.Text = "Sat"
    SaturdayLabel.Width = ComponentLength.FromPercentage(100 / 7)
    SaturdayLabel.CustomCssClassName = "Base_DaysOfWeekField_DayOfWeekLabel"
    SundayLabel.Text = "Sun"
    SundayLabel.Width = ComponentLength.FromPercentage(100 / 7)
    SundayLabel.CustomCssClassName = "Base_DaysOfWeekField_DayOfWeekLabel"
  End Sub
#End Region

  ''' <summary>
  ''' The Field base constructor calls this when it styles the title label, so the returned 4 pixels
  ''' replace the default top padding of 7.
  ''' </summary>
  Protected Overrides Function GetTitleLabelTopPadding() As Integer
    Return 4
  End Function
End Class
End Namespace
