' Renders a text label that hands its text, horizontal alignment and wrapping to a single
' TextLiteral child, while vertical alignment and tooltip are kept as component properties. The
' box CSS class falls back to Base_Label. A non-empty tooltip adds mouse handlers that show and
' hide it through the page.
Namespace Ui
  Friend Class Label
    Inherits StyleableControl

    Private m_VerticalAlignment As New ComponentScalarProperty(Of ControlVerticalAlignment)(Me, ControlVerticalAlignment.Top)
    Private ReadOnly m_Tooltip As New ComponentScalarProperty(Of String)(Me, String.Empty)

    ''' <summary>
    ''' The TextLiteral is the child added in the constructor; Text, HorizontalAlignment and
    ''' WrapText all read and write through it.
    ''' </summary>
    Private ReadOnly Property TextLiteral As TextLiteral
      Get
        TextLiteral = ChildComponents.First().CastAs(Of TextLiteral)()
      End Get
    End Property

    Friend Property HorizontalAlignment As HorizontalTextAlignment
      Get
        HorizontalAlignment = TextLiteral.HorizontalAlignment
      End Get
      Set(ByVal pValue As HorizontalTextAlignment)
        TextLiteral.HorizontalAlignment = pValue
      End Set
    End Property

    Friend Property VerticalAlignment As ControlVerticalAlignment
      Get
        VerticalAlignment = m_VerticalAlignment.Value
      End Get
      Set(ByVal pValue As ControlVerticalAlignment)
        m_VerticalAlignment.Value = pValue
      End Set
    End Property

    Friend Property WrapText As Boolean
      Get
        WrapText = TextLiteral.WrapText
      End Get
      Set(ByVal pValue As Boolean)
        TextLiteral.WrapText = pValue
      End Set
    End Property

    Friend Property Text As String
      Get
        Text = TextLiteral.Value
      End Get
      Set(ByVal pText As String)
        TextLiteral.Value = pText
      End Set
    End Property

    Friend Property Tooltip As String
      Get
        Tooltip = m_Tooltip.Value
      End Get
      Set(ByVal pValue As String)
        ' The value is localized on assignment, so the getter returns the localized text rather
        ' than what was passed in.
        m_Tooltip.Value = Services.ServiceRequestContext.LanguageDictionary.Localize(pValue)
      End Set
    End Property

    Friend Sub New()
      ' Chains to the text constructor with an empty string, so both constructors create the
      ' TextLiteral child.
      MyClass.New(String.Empty)
    End Sub

    Friend Sub New(ByVal pText As String)
      ChildComponents.AddItems(New TextLiteral(pText, False))
    End Sub

    Protected Overrides Function GetBoxCssClassName() As String
      Dim lBaseCssClassName As String

      lBaseCssClassName = MyBase.GetBoxCssClassName()
      ' A class name supplied by the base control wins. Base_Label is used only when the base
      ' returns an empty string.
      If lBaseCssClassName = String.Empty Then
        GetBoxCssClassName = "Base_Label"
      Else
        GetBoxCssClassName = lBaseCssClassName
      End If
    End Function

    Protected Overrides Function GetBoxCustomHtmlAttributes() As IEnumerable(Of Web.HtmlAttribute)
      Dim lCustomHtmlAttributes As New List(Of Web.HtmlAttribute)()

      lCustomHtmlAttributes.AddRange(MyBase.GetBoxCustomHtmlAttributes())
      ' With an empty tooltip no mouse handlers are emitted. Otherwise hovering calls the page's
      ' show-tooltip script with the localized text, and leaving hides it.
      If Tooltip <> String.Empty Then
        lCustomHtmlAttributes.Add(New Web.HtmlAttribute("onmouseover", Page.CreateShowToolTipCall(Tooltip)))
        lCustomHtmlAttributes.Add(New Web.HtmlAttribute("onmouseleave", Page.CreateHideToolTipCall()))
      End If

      GetBoxCustomHtmlAttributes = lCustomHtmlAttributes
    End Function

    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection
      GetBoxStackDirection = ControlStackDirection.Horizontal
    End Function

    Protected Overrides Function GetBoxHorizontalAlignment() As ControlHorizontalAlignment
      Select Case HorizontalAlignment
        ' Justified text has no box counterpart and is laid out as Left; any unlisted value also
        ' falls back to Left.
        Case HorizontalTextAlignment.Left, HorizontalTextAlignment.Justified
          Return ControlHorizontalAlignment.Left

        Case HorizontalTextAlignment.Center
          Return ControlHorizontalAlignment.Center

        Case HorizontalTextAlignment.Right
          Return ControlHorizontalAlignment.Right

        Case Else
          Return ControlHorizontalAlignment.Left
      End Select
    End Function

    Protected Overrides Function GetBoxVerticalAlignment() As ControlVerticalAlignment
      Return VerticalAlignment
    End Function
  End Class
End Namespace
