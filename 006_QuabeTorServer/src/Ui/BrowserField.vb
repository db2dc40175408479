' Provides an abstract input field that shows a value as caption text beside a pick button, while
' a subclass supplies the window to open and the caption text. Clicking the button displays that
' window. When BrowserWindow_Closed receives a result that was not cancelled, the result's Tag
' becomes Value, which refreshes the caption and tooltip and raises ValueChanged.
Namespace Ui
Friend MustInherit Class BrowserField
  Inherits InputField

  Friend Event ValueChanged(pValue As Object)

  Private ReadOnly Property CaptionLabel As Label
    Get
      Return FieldComponents.First().CastAs(Of Label)()
    End Get
  End Property

  Private ReadOnly Property BrowseButton As Button
    Get
      Return Buttons.First().CastAs(Of Button)()
    End Get
  End Property

  Private m_Value As Object = Nothing
  ''' <summary>
  ''' Each assignment re-reads GetCaption for both text and tooltip and raises ValueChanged, even
  ''' when the same value is assigned again.
  ''' </summary>
  Friend Property Value As Object
    Get
      Return m_Value
    End Get
    Set(value As Object)
      m_Value = value
      CaptionLabel.Text = GetCaption()
      CaptionLabel.Tooltip = GetCaption()
      RaiseEvent ValueChanged(value)
    End Set
  End Property

  Friend Sub New(pTitle As String, pTooltip As String)
    MyBase.New(pTitle, New Component() {New Label()})

    'Add a custom button to open the browse window
    Buttons.Add(New Button(Symbol.Pick, pTooltip))

    'Initialize the label to render the value
    With CaptionLabel
      .CustomCssClassName = "Base_BrowserField_CaptionLabel"
      .Width = ComponentLength.FromPercentage(100)
    End With

    'Initialize the browse button
    With BrowseButton
      .Key = "Browse"
    End With

    ' Runs the Value setter once so the label gets its first caption, which means GetCaption is
    ' called from this base constructor before any subclass constructor body has run.
    Value = Nothing

    'Register for the browse button
    AddHandler ButtonClicked, AddressOf BrowserField_ButtonClicked
  End Sub

  Friend Overrides Sub RemoveCustomButtons()
    'Remove the browse button
    While Buttons.Count > 1
      Buttons.RemoveAt(1)
    End While
  End Sub

  Private Sub BrowserField_ButtonClicked(pSender As String)
    Select Case pSender
      Case "Browse"
        'Create the dialog
        Page.DisplayWindow(CreateBrowserWindow())
    End Select
  End Sub

  Protected Sub BrowserWindow_Closed(pResult As Window.WindowResult)
    If pResult.HasBeenCancelled Then Return

    Value = pResult.Tag
  End Sub

  Protected MustOverride Function CreateBrowserWindow() As Window
  Protected MustOverride Function GetCaption() As String
End Class
End Namespace
