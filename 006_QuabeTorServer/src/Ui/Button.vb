' A clickable styleable control with two children, a Symbol first and a TextLiteral last, which
' are shown or hidden according to its ButtonType. Its settings live in ComponentScalarProperty
' fields bound to the instance. The code-generation overrides read those settings to pick the box
' CSS class, lay the children out horizontally with vertical centering, and attach tooltip and
' click attributes. A click in the page becomes a request for the Clicked event that carries Key.
' A disabled button gets a data-disabled marker instead of a click handler.
Imports QuabeTor.Server.Web

Namespace Ui
Class Button
  Inherits StyleableControl

#Region "Constants"

  ''' <summary>
  ''' Each value maps to one CSS class in GetBoxCssClassName and to one child-visibility combination
  ''' in the Type setter.
  ''' </summary>
  Friend Enum ButtonType As Byte
    Empty = 0
    SymbolOnly = 1
    CaptionOnly = 2
    SymbolAndCaption = 3
  End Enum

  ''' <summary>
  ''' Spacing between symbol and caption, returned by GetBoxStackSpacing.
  ''' </summary>
  Friend Const StackSpacing As Double = 7

#End Region

#Region "Events"

  ''' <summary>
  ''' Its name is passed with Key to Page.CreateEventHandlingRequestCall when the onclick attribute
  ''' is built.
  ''' </summary>
  Friend Event Clicked(ByVal pSender As String)

#End Region

#Region "Fields"

  ''' <summary>
  ''' Sent along with the click request; empty unless set.
  ''' </summary>
  Private _Key As String = String.Empty

#End Region

#Region "Properties"

  Friend Property Key As String
    Get
      Return _Key
    End Get
    Set(ByVal pKey As String)
      _Key = pKey
    End Set
  End Property

  ''' <summary>
  ''' Setting the type also toggles Visible on both children; for example, CaptionOnly hides the
  ''' symbol and shows the caption. The children must already exist, which is why the constructor
  ''' adds them before it assigns Type.
  ''' </summary>
  Friend Property Type As ButtonType
    Get
      Return m_Type.Value
    End Get
    Set(ByVal pButtonType As ButtonType)
      m_Type.Value = pButtonType

      Select Case pButtonType
        Case ButtonType.Empty
          Symbol.Visible = False
          CaptionLiteral.Visible = False

        Case ButtonType.SymbolOnly
          Symbol.Visible = True
          CaptionLiteral.Visible = False

        Case ButtonType.CaptionOnly
          Symbol.Visible = False
          CaptionLiteral.Visible = True

        Case ButtonType.SymbolAndCaption
          Symbol.Visible = True
          CaptionLiteral.Visible = True
      End Select
    End Set
  End Property
  ''' <summary>
  ''' Defaults to SymbolAndCaption, but the private constructor, which every other constructor
  ''' calls, always overwrites it through the Type setter.
  ''' </summary>
  Private ReadOnly m_Type As New ComponentScalarProperty(Of ButtonType)(Me, ButtonType.SymbolAndCaption)

  ''' <summary>
  ''' Relies on the symbol being the first child, as added in the constructor; reordering
  ''' ChildComponents would break both this lookup and CaptionLiteral.
  ''' </summary>
  Friend ReadOnly Property Symbol As Symbol
    Get
      Return ChildComponents.First.CastAs(Of Symbol)
    End Get
  End Property

  Friend Property SymbolWidth As CssStyleWidthProperty
    Get
      Return Symbol.Width
    End Get
    Set(ByVal pWidth As CssStyleWidthProperty)
      Symbol.Width = pWidth
    End Set
  End Property

  Private ReadOnly Property CaptionLiteral As TextLiteral
    Get
      Return ChildComponents.Last.CastAs(Of TextLiteral)
    End Get
  End Property

  Friend Property HorizontalAlignment As ControlHorizontalAlignment
    Get
      Return m_HorizontalAlignment.Value
    End Get
    Set(ByVal pAlignment As ControlHorizontalAlignment)
      m_HorizontalAlignment.Value = pAlignment
    End Set
  End Property
  Private ReadOnly m_HorizontalAlignment As New ComponentScalarProperty(Of ControlHorizontalAlignment)(Me, ControlHorizontalAlignment.Left)

  ''' <summary>
  ''' Stored in the TextLiteral child, so the caption is kept even while Type hides it.
  ''' </summary>
  Friend Property Caption As String
    Get
      Return CaptionLiteral.Value
    End Get
    Set(ByVal pCaption As String)
      CaptionLiteral.Value = pCaption
    End Set
  End Property

  ''' <summary>
  ''' The setter stores the localized text, so the getter returns the translation rather than the
  ''' argument that was passed in.
  ''' </summary>
  Friend Property Tooltip As String
    Get
      Return m_Tooltip.Value
    End Get
    Set(ByVal pTooltip As String)
      m_Tooltip.Value = Services.ServiceRequestContext.LanguageDictionary.Localize(pTooltip)
    End Set
  End Property
  Private ReadOnly m_Tooltip As New ComponentScalarProperty(Of String)(Me, String.Empty)

  Friend Property Enabled As Boolean
    Get
      Return m_Enabled.Value
    End Get
    Set(ByVal pEnabled As Boolean)
      m_Enabled.Value = pEnabled
    End Set
  End Property
  Private ReadOnly m_Enabled As New ComponentScalarProperty(Of Boolean)(Me, True)

#End Region

#Region "Methods"

#Region "Construction and Destruction"

  ''' <summary>
  ''' Children are added before Type is assigned because the Type setter reaches them through First
  ''' and Last. The symbol always gets the symbol-and-caption symbol class, whatever the type.
  ''' </summary>
  Private Sub New(ByVal pType As ButtonType,
                  ByVal pSymbol As Symbol,
                  ByVal pCaption As String,
                  ByVal pTooltip As String)
    ChildComponents.AddItems(pSymbol, New TextLiteral(False))
    pSymbol.CustomCssClassName = "Base_Button_SymbolAndCaption_Symbol"

    Type = pType
    Caption = pCaption
    Tooltip = pTooltip
  End Sub

  ''' <summary>
  ''' Empty and tooltip-only buttons still get Symbol.User as a hidden first child, so the First and
  ''' Last lookups keep working.
  ''' </summary>
  Friend Sub New()
    Me.New(ButtonType.Empty, Symbol.User, String.Empty, String.Empty)
  End Sub

  Friend Sub New(ByVal pTooltip As String)
    Me.New(ButtonType.Empty, Symbol.User, String.Empty, pTooltip)
  End Sub

  Friend Sub New(ByVal pCaption As String,
                 ByVal pTooltip As String)
    Me.New(ButtonType.CaptionOnly, Symbol.User, pCaption, pTooltip)
  End Sub

  Friend Sub New(ByVal pSymbol As Symbol,
                 ByVal pCaption As String,
                 ByVal pTooltip As String)
    Me.New(ButtonType.SymbolAndCaption, pSymbol, pCaption, pTooltip)
  End Sub

  Friend Sub New(ByVal pSymbol As Symbol,
                 ByVal pTooltip As String)
    Me.New(ButtonType.SymbolOnly, pSymbol, String.Empty, pTooltip)
  End Sub

#End Region

#Region "Code Generation"

#Region "HTML"

  ''' <summary>
  ''' A custom class from the base takes precedence; otherwise the class follows Type, so SymbolOnly
  ''' gives Base_Button_SymbolOnly. The final empty return is reached only for a value outside the
  ''' enum.
  ''' </summary>
  Protected Overrides Function GetBoxCssClassName() As String
    If MyBase.GetBoxCssClassName <> String.Empty Then
      Return MyBase.GetBoxCssClassName
    Else
      Select Case Type
        Case ButtonType.Empty
          Return "Base_Button_Empty"

        Case ButtonType.SymbolOnly
          Return "Base_Button_SymbolOnly"

        Case ButtonType.CaptionOnly
          Return "Base_Button_CaptionOnly"

        Case ButtonType.SymbolAndCaption
          Return "Base_Button_SymbolAndCaption"
      End Select

      Return String.Empty
    End If
  End Function

  ''' <summary>
  ''' Starts from the base attributes and appends show and hide tooltip handlers only when Tooltip
  ''' is non-empty. It then adds either an onclick that posts the Clicked event with Key or
  ''' data-disabled, never both.
  ''' </summary>
  Protected Overrides Function GetBoxCustomHtmlAttributes() As IEnumerable(Of HtmlAttribute)
    Dim lAttributes As New List(Of HtmlAttribute)
    lAttributes.AddRange(MyBase.GetBoxCustomHtmlAttributes)

    If Tooltip <> String.Empty Then
      lAttributes.Add(New HtmlAttribute("onmouseover", Page.CreateShowToolTipCall(Tooltip)))
      lAttributes.Add(New HtmlAttribute("onmouseleave", Page.CreateHideToolTipCall))
    End If

    If Enabled Then
      lAttributes.Add(New HtmlAttribute("onclick", Page.CreateEventHandlingRequestCall(Me, NameOf(Clicked), Key, String.Empty, True)))
    Else
      lAttributes.Add(New HtmlAttribute("data-disabled", "true"))
    End If

    Return lAttributes
  End Function

  Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
    Return ControlStackDirection.Horizontal
  End Function

  Protected Overrides Function GetBoxStackSpacing() As Double
    Return StackSpacing
  End Function

  Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
    Return HorizontalAlignment
  End Function

  Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
    Return ControlVerticalAlignment.Center
  End Function

#End Region

#End Region

#End Region

End Class
End Namespace
