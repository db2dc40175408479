' A server-side text box component that renders either a textarea or a single-line input and keeps
' its settings in ComponentScalarProperty fields bound to this instance. Assigning Text raises
' OnChange only when the value really differs. Values sent back by the browser arrive through the
' IViewStateComponent methods: the value path sets the text property's
' SuppressComponentUpdateOnNextValueChange flag and then assigns Text, so OnChange can still fire.
' Selection indices are stored separately, and the CSS output layers font family and alignment
' over the base class styles.
Imports QuabeTor.Server.Web

Namespace Ui
Class TextInput
  Inherits SizableInput
  Implements IViewStateComponent

#Region "Events"

  Friend Event OnChange()
  Friend Event OnEnterKeyPressed()
  ''' <summary>
  ''' The single-line input's onblur call passes this event's name through NameOf, so renaming the
  ''' event also changes the name sent in that request.
  ''' </summary>
  Friend Event LostFocus()

#End Region

#Region "Properties"

  Friend Property FontType As UiFontType
    Get
      Return m_FontType.Value
    End Get
    Set(ByVal pFontType As UiFontType)
      m_FontType.Value = pFontType
    End Set
  End Property
  ''' <summary>
  ''' Standard is the default, so new inputs get the DefaultFont family unless FontType is changed.
  ''' </summary>
  Private ReadOnly m_FontType As New ComponentScalarProperty(Of UiFontType)(Me, UiFontType.Standard)

  Friend Property Multiline As Boolean
    Get
      Return m_Multiline.Value
    End Get
    Set(ByVal pMultiline As Boolean)
      m_Multiline.Value = pMultiline
    End Set
  End Property
  Private ReadOnly m_Multiline As New ComponentScalarProperty(Of Boolean)(Me, False)

  Friend Property HorizontalAlignment As HorizontalTextAlignment
    Get
      Return m_HorizontalAlignment.Value
    End Get
    Set(ByVal pHorizontalAlignment As HorizontalTextAlignment)
      m_HorizontalAlignment.Value = pHorizontalAlignment
    End Set
  End Property
  Private ReadOnly m_HorizontalAlignment As New ComponentScalarProperty(Of HorizontalTextAlignment)(Me, HorizontalTextAlignment.Left)

  Friend Property Text As String
    Get
      Return m_Text.Value
    End Get
    Set(ByVal pText As String)
      ' The comparison must run before the assignment, since the old value is gone afterwards.
      ' Setting "abc" over "abc" raises nothing, while "" to "x" raises OnChange. Because VB
      ' string comparison treats Nothing as equal to "", assigning Nothing over "" raises nothing
      ' either.
      Dim lChanged As Boolean = Me.Text <> pText

      m_Text.Value = pText

      If lChanged Then
        RaiseEvent OnChange()
      End If
    End Set
  End Property
  Private ReadOnly m_Text As New ComponentScalarProperty(Of String)(Me, String.Empty)

  Friend Property ObscureText As Boolean
    Get
      Return m_ObscureText.Value
    End Get
    Set(ByVal pObscureText As Boolean)
      m_ObscureText.Value = pObscureText
    End Set
  End Property

  Friend Property IsReadOnly As Boolean
    Get
      Return m_IsReadOnly.Value
    End Get
    Set(ByVal pIsReadOnly As Boolean)
      m_IsReadOnly.Value = pIsReadOnly
    End Set
  End Property
  Private ReadOnly m_IsReadOnly As New ComponentScalarProperty(Of Boolean)(Me, False)
  Private ReadOnly m_ObscureText As New ComponentScalarProperty(Of Boolean)(Me, False)

#Region "ViewState Properties"

  Friend Property ViewStateSelectionStartIndex As Integer
    Get
      Return m_ViewStateSelectionStartIndex
    End Get
    Private Set(ByVal pIndex As Integer)
      m_ViewStateSelectionStartIndex = pIndex
    End Set
  End Property
  ''' <summary>
  ''' Integer.MinValue marks that the browser has not reported a selection yet. With both indices at
  ''' this value, ViewStateHasSelection is False.
  ''' </summary>
  Private m_ViewStateSelectionStartIndex As Integer = Integer.MinValue

  Friend Property ViewStateSelectionEndIndex As Integer
    Get
      Return m_ViewStateSelectionEndIndex
    End Get
    Private Set(ByVal pIndex As Integer)
      m_ViewStateSelectionEndIndex = pIndex
    End Set
  End Property
  Private m_ViewStateSelectionEndIndex As Integer = Integer.MinValue

  Friend ReadOnly Property ViewStateHasSelection As Boolean
    Get
      ' A range only counts as a selection when the end lies past the start. For example, (2, 5)
      ' yields True, while a bare caret at (3, 3) yields False.
      Return ViewStateSelectionEndIndex > ViewStateSelectionStartIndex
    End Get
  End Property

#End Region

  Friend Property OnInputJavaScriptEventHandler As String
    Get
      Return m_OnInputJavaScriptEventHandler.Value
    End Get
    Set(ByVal pValue As String)
      m_OnInputJavaScriptEventHandler.Value = pValue
    End Set
  End Property
  Private m_OnInputJavaScriptEventHandler As New ComponentScalarProperty(Of String)(Me, String.Empty)

#End Region

#Region "Methods"

  ''' <summary>
  ''' This only sets the flag on the text property; it is set just before a view-state assignment to
  ''' Text, so that the flag applies to that change.
  ''' </summary>
  Private WriteOnly Property SuppressAutomaticComponentUpdateForNextTextChange As Boolean
    Set(ByVal pValue As Boolean)
      m_Text.SuppressComponentUpdateOnNextValueChange = pValue
    End Set
  End Property

#Region "Code Generation"

#Region "HTML"

  Friend Overrides Sub AppendInnerHtmlCode(ByVal pCodeBuilder As System.Text.StringBuilder)
    ' Multiline chooses the element. The textarea branch attaches only the tab-handling keydown
    ' script, while the input branch also wires the oninput, onkeyup and onblur handlers.
    Select Case Multiline
      Case True
        With pCodeBuilder
          ' The keydown script intercepts key code 9 (Tab). It replaces the selected range with a
          ' tab character, puts the caret just after it, and returns false so the keystroke does
          ' not move focus.
          .Append("<textarea id='" & Id.ToString & "'" &
                  "          class='Base_TextInput'" &
                  "          data-isviewstatecomponent='true'" &
                  "          data-viewstatevalueattributename='value'" &
                  "          data-viewstateselectionstartattributename='selectionStart'" &
                  "          data-viewstateselectionendattributename='selectionEnd'" &
                  "          spellcheck='false'" &
                  "          auto-complete='new-password'" &
                  "          style='" & GetCssStyleProperties.ToCssDeclaration & "'" &
                  HtmlAttribute.ToHtmlCode("onkeydown", "if(event.keyCode===9){var v=this.value,s=this.selectionStart,e=this.selectionEnd;this.value=v.substring(0, s)+'\t'+v.substring(e);this.selectionStart=this.selectionEnd=s+1;return false;}"))

          If Enabled = False Then
            .Append(" disabled")
          End If

          If IsReadOnly = True Then
            .Append(" readonly")
          End If

          .Append(">")

          ' Inside a textarea the text is element content, so it is HTML-encoded here rather than
          ' passed as an attribute.
          .Append(System.Net.WebUtility.HtmlEncode(Me.Text))

          .Append("</textarea>")
        End With

      Case False
        With pCodeBuilder
          .Append("<input id='" & Id.ToString & "'")

          .Append("       name='" & Id.ToString & "'")

          .Append("       class='Base_TextInput'")

          ' ObscureText only switches the input type to password; the value is still written into
          ' the markup below.
          .Append("       type='" & If(ObscureText = True, "password", "text") & "'")

          .Append("       data-isviewstatecomponent='true'" &
                  "       data-viewstatevalueattributename='value'" &
                  "       data-viewstateselectionstartattributename='selectionStart'" &
                  "       data-viewstateselectionendattributename='selectionEnd'")

          .Append("       spellcheck='false'" &
                  "       autocomplete='new-password'")

          .Append("       style='" & GetCssStyleProperties.ToCssDeclaration & "'" &
                  HtmlAttribute.ToHtmlCode("value", Me.Text))

          ' A custom oninput handler is emitted only when one was set; the default empty string
          ' adds nothing.
          If OnInputJavaScriptEventHandler <> String.Empty = True Then
            .Append(HtmlAttribute.ToHtmlCode("oninput", OnInputJavaScriptEventHandler))
          End If

          .Append(HtmlAttribute.ToHtmlCode("onkeyup", "Base_TextInput_Function_OnKeyPress(this, event);"))

          ' On blur, the browser sends an event-handling request that names the LostFocus event,
          ' with empty strings for both argument slots.
          .Append(HtmlAttribute.ToHtmlCode("onblur", Page.CreateEventHandlingRequestCall(Me, NameOf(LostFocus), String.Empty, String.Empty, False)))

          If Enabled = False Then
            .Append(" disabled")
          End If

          If IsReadOnly = True Then
            .Append(" readonly")
          End If

          .Append(">")
        End With
    End Select
  End Sub

  Protected Overrides Function GetCssStyleProperties() As CssStylePropertyCollection
    ' This starts from a copy of the base class's styles, so size-related styling is kept and only
    ' font and alignment are added.
    Dim lStyles As New CssStylePropertyCollection(MyBase.GetCssStyleProperties)

    With lStyles
      Select Case FontType
        Case UiFontType.Standard
          .Add(CssStyleFontFamilyProperty.FromFontFamilyName("DefaultFont"))

        Case UiFontType.Monospace
          .Add(CssStyleFontFamilyProperty.FromFontFamilyName("MonospaceFont"))
      End Select

      ' Left has no case here, so no text-align is emitted for it and the element keeps its
      ' default alignment.
      Select Case HorizontalAlignment
        Case HorizontalTextAlignment.Center
          .Add(CssStyleTextAlignProperty.FromCenter)

        Case HorizontalTextAlignment.Right
          .Add(CssStyleTextAlignProperty.FromRight)

        Case HorizontalTextAlignment.Justified
          .Add(CssStyleTextAlignProperty.FromJustify)
      End Select
    End With

    Return lStyles
  End Function

#End Region

#End Region

#End Region

#Region "Interface Implementations"

#Region "IViewStateComponent"

  Private Sub SetViewStateValue(ByVal pValue As String) Implements IViewStateComponent.SetViewStateValue
    ' The flag must be set before Text is assigned so that it applies to this change coming from
    ' the browser.
    SuppressAutomaticComponentUpdateForNextTextChange = True

    Me.Text = pValue
  End Sub

  Private Sub SetViewStateSelection(ByVal pStartIndex As Integer, ByVal pEndIndex As Integer) Implements IViewStateComponent.SetViewStateSelection
    ' The indices are stored exactly as received, with no range check against the length of Text.
    ViewStateSelectionStartIndex = pStartIndex
    ViewStateSelectionEndIndex = pEndIndex
  End Sub

#End Region

#End Region

End Class
End Namespace
