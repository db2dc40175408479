' Edits a date, a time of day, or both, through five child components: a read-only text box that
' shows the date, a button that opens a month picker, hour and minute number inputs, and a colon
' between them. The chosen day is held in DatePart, while the hour and minute are held in their
' own inputs. The Value getter joins these parts and the setter splits them out again. The two
' constructor flags fix which parts are visible. The picker callback writes back through Value,
' which keeps the displayed text and DatePart in step.
Imports QuabeTor.Server.Web

Namespace Ui
''' <summary>Field with a readonly textbox and popup date/time picker.</summary>
''' <remarks>
''' <list>
''' <listheader>Control:</listheader>
''' <item>Input elements   (all regular <see cref="Input"/> requirements)               </item>
''' <item>TextInput         (readonly textbox for formatted datetime)                   </item>
''' <item>Button            (popup datepicker)                                          </item>
''' </list>
''' <list>
''' <listheader>Properties:</listheader>
''' <item>Value                                                                         </item>
''' <item>ReadOnly           (inherited)                                                </item>
''' <item>Enabled            (inherited)                                                </item>
''' </list>
''' <list>
''' <listheader>Events:</listheader>
''' <item>-                  (inherited)                                                </item>
''' </list>
''' <list>
''' <listheader>Methods:</listheader>
''' <item>-                  (inherited)                                                </item>
''' </list>
''' </remarks>
Friend Class DateTimeField
  Inherits InputField

#Region "Private Properties"
  ''' <summary>
  ''' The accessors below fetch children by position, so they depend on the component order passed
  ''' to the base constructor: text box, button, hour, separator, minute.
  ''' </summary>
  Private ReadOnly Property DateInput As TextInput
    Get
      Return FieldComponents.First.CastAs(Of TextInput)
    End Get
  End Property
  Private ReadOnly Property BrowseDateButton As Button
    Get
      Return FieldComponents(1).CastAs(Of Button)
    End Get
  End Property
  Private ReadOnly Property HourInput As NumberInput
    Get
      Return FieldComponents(2).CastAs(Of NumberInput)
    End Get
  End Property
  Private ReadOnly Property HourMinuteSeparatorTextLiteral As TextLiteral
    Get
      Return FieldComponents(3).CastAs(Of TextLiteral)
    End Get
  End Property
  Private ReadOnly Property MinuteInput As NumberInput
    Get
      Return FieldComponents.Last.CastAs(Of NumberInput)
    End Get
  End Property

  ''' <summary>
  ''' The day part of the value. The text box only displays it, so this property is what the getter
  ''' reads. The constructor's Value assignment overwrites the Date.Now default.
  ''' </summary>
  Private Property DatePart As Date = Date.Now
#End Region

#Region "Public Properties"
  Friend Property Value As Date
    Get
      Dim vValue As Date = Date.MaxValue
      ' Without time input, the result is midnight of DatePart, and any hour or minute left in the
      ' hidden inputs is ignored.
      If InputTime Then
        vValue = New Date(DatePart.Year, DatePart.Month, DatePart.Day,
                          HourInput.Value, MinuteInput.Value, 0)
      Else
        vValue = New Date(DatePart.Year, DatePart.Month, DatePart.Day)
      End If
      ' Both branches pass through the neutral conversion, so callers get the same form that the
      ' setter stores in DatePart.
      Return Data.DateTimeSupporter.GetNeutralDateTime(vValue)
    End Get
    Set(value As Date)
      'Set time
      If InputTime Then
        ' Hour and minute are copied only when time input is on. Otherwise the hidden inputs keep
        ' whatever they already held.
        HourInput.Value = value.Hour
        MinuteInput.Value = value.Minute
      End If

      'Set date
      DatePart = Data.DateTimeSupporter.GetNeutralDateTime(Data.DateTimeSupporter.GetDayDateTime(value))
      ' The text is formatted from the incoming value using the current request user's short date
      ' format, not from DatePart.
      DateInput.Text = Services.ServiceRequestContext.User.FormatShortDate(value)
    End Set
  End Property

  Private ReadOnly Property InputDate As Boolean = False
  Private ReadOnly Property InputTime As Boolean = False
#End Region

#Region "Constructors"
  Friend Sub New(pTitle As String,
                 pInputDate As Boolean,
                 pInputTime As Boolean)
    ' The order of these five components sets the indices used by the accessors above. The number
    ' inputs limit hours to 0–23 and minutes to 0–59.
    MyBase.New(pTitle, New TextInput, New Button(Symbol.Calendar, String.Empty), New NumberInput(0, 23), New TextLiteral(":", False), New NumberInput(0, 59))

    'Set textinput
    With DateInput
      .Width = ComponentLength.FromPercentage(100)
      .HorizontalAlignment = HorizontalTextAlignment.Right
      .IsReadOnly = True
      .Visible = pInputDate
    End With

    'Set button
    BrowseDateButton.Visible = pInputDate

    'Set hour input
    With HourInput
      .Width = ComponentLength.FromAbsolute(50)
      ' The extra 10 pixel left margin is added only when the date part is shown, to separate the
      ' hour input from the date button.
      If pInputDate Then .CustomCssStyleProperties.Add(CssStyleMarginLeftProperty.FromPixels(10))
      .Visible = pInputTime
    End With

    'Set hour-minute separator
    HourMinuteSeparatorTextLiteral.Visible = pInputTime

    'Set minute input
    With MinuteInput
      .Width = ComponentLength.FromAbsolute(50)
      .Visible = pInputTime
    End With

    ' The flags are stored before Value is assigned because the setter reads InputTime. In the
    ' opposite order, the hour and minute inputs would not receive the current time.
    _InputDate = pInputDate
    _InputTime = pInputTime
    Value = Date.Now

    'Set custom events
    AddHandler BrowseDateButton.Clicked, AddressOf BrowseDateButton_Clicked
  End Sub
#End Region

#Region "Protected Overrides"
  ''' <summary>
  ''' Overrides method of <see cref="SizableControl"/>. 
  ''' Determines the vertical child alignment of this control.
  ''' </summary>
  ''' <returns>The vertical child alignment</returns>
  Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
    ' Centers the text box, button, number inputs and colon vertically on one line, where the base
    ' field aligns children to the top.
    Return ControlVerticalAlignment.Center
  End Function
#End Region

#Region "Private Methods"
#Region "Events"
  Private Sub BrowseDateButton_Clicked(pSender As String)
    ' The picker opens on the month of the current value. On confirm, the chosen day is combined
    ' with the current hour and minute, so picking a new day at 14:30 keeps 14:30. A cancelled
    ' dialog leaves Value untouched.
    Page.DisplayWindow(BrowserSheet.CreateBrowserWindow(New Data.Month(Value), Sub(pResult)
                                                                                 Dim vNewDate As Date = Date.MinValue
                                                                                 If pResult.HasBeenCancelled = False Then
                                                                                   vNewDate = DirectCast(pResult.Tag, Date)
                                                                                   Value = New Date(vNewDate.Year, vNewDate.Month, vNewDate.Day, Value.Hour, Value.Minute, 0)
                                                                                 End If
                                                                               End Sub))
  End Sub
#End Region
#End Region

End Class
End Namespace
