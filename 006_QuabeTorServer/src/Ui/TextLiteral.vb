' TextLiteral renders a piece of text as a div whose id is the component Id. Its style carries
' display, bold and alignment rules, and a class selects wrapped or single-line layout. Every
' styling value lives in a ComponentScalarProperty owned by this instance. Value is localized when
' assigned and HTML-encoded when rendered. An optional tooltip adds mouse handlers that show the
' same text.
Imports System.Text

Namespace Ui
  Friend Class TextLiteral
    Inherits Primitive

    Private ReadOnly m_Bold As ComponentScalarProperty(Of Boolean) = New ComponentScalarProperty(Of Boolean)(Me, False)
    Private ReadOnly m_Italic As ComponentScalarProperty(Of Boolean) = New ComponentScalarProperty(Of Boolean)(Me, False)
    Private ReadOnly m_WrapText As ComponentScalarProperty(Of Boolean) = New ComponentScalarProperty(Of Boolean)(Me, False)
    Private ReadOnly m_HorizontalAlignment As ComponentScalarProperty(Of HorizontalTextAlignment) = New ComponentScalarProperty(Of HorizontalTextAlignment)(Me, HorizontalTextAlignment.Left)

    ''' <summary>
    ''' Held as Object, so the If in AppendInnerHtmlCode converts it back to Boolean at run time.
    ''' </summary>
    Private ReadOnly m_IncludeTooltip As Object = False
    Private ReadOnly m_Value As ComponentScalarProperty(Of String) = New ComponentScalarProperty(Of String)(Me, String.Empty)

    Friend Property Bold() As Boolean
      Get
        Return m_Bold.Value
      End Get
      Set(ByVal pValue As Boolean)
        m_Bold.Value = pValue
      End Set
    End Property

    Friend Property Italic() As Boolean
      Get
        Return m_Italic.Value
      End Get
      Set(ByVal pValue As Boolean)
        m_Italic.Value = pValue
      End Set
    End Property

    Friend Property WrapText() As Boolean
      Get
        Return m_WrapText.Value
      End Get
      Set(ByVal pValue As Boolean)
        m_WrapText.Value = pValue
      End Set
    End Property

    Friend Property HorizontalAlignment() As HorizontalTextAlignment
      Get
        Return m_HorizontalAlignment.Value
      End Get
      Set(ByVal pValue As HorizontalTextAlignment)
        m_HorizontalAlignment.Value = pValue
      End Set
    End Property

    Friend Property Value() As String
      Get
        Return m_Value.Value
      End Get
      Set(ByVal pValue As String)
        ' Localization runs on every assignment, so the getter returns the localized text, not the
        ' caller's original string.
        m_Value.Value = Services.ServiceRequestContext.LanguageDictionary.Localize(pValue)
      End Set
    End Property

    ''' <summary>
    ''' Assigning through the Value property makes constructor text localized too. The parameterless
    ''' constructor passes String.Empty through here.
    ''' </summary>
    Friend Sub New(ByVal pValue As String, Optional ByVal pIncludeToolTip As Boolean = False)
      Me.Value = pValue
      m_IncludeTooltip = pIncludeToolTip
    End Sub

    Friend Sub New(Optional ByVal pIncludeToolTip As Boolean = False)
      Me.New(String.Empty, pIncludeToolTip)
    End Sub

    Friend Overrides Sub AppendInnerHtmlCode(ByVal pCodeBuilder As StringBuilder)
      Dim lStyleProperties As Web.CssStylePropertyCollection = New Web.CssStylePropertyCollection

      With lStyleProperties
        ' A hidden literal still writes its div, only with display:none, so the element and its id
        ' stay in the markup.
        .Add(If(Visible, Web.CssStyleDisplayProperty.FromInlineBlock, Web.CssStyleDisplayProperty.FromNone))
        If Bold Then .Add(Web.CssStyleFontWeightProperty.FromBold)
        ' Left adds no text-align rule and relies on the default alignment.
        Select Case HorizontalAlignment
          Case HorizontalTextAlignment.Center : .Add(Web.CssStyleTextAlignProperty.FromCenter)
          Case HorizontalTextAlignment.Right : .Add(Web.CssStyleTextAlignProperty.FromRight)
          Case HorizontalTextAlignment.Justified : .Add(Web.CssStyleTextAlignProperty.FromJustify)
        End Select
      End With

      With pCodeBuilder
        .Append("<div id='" & Id.ToString() & "' ")
        If m_IncludeTooltip Then
          ' The tooltip shows the already localized Value, inserted into a double-quoted
          ' attribute.
          .Append(String.Format("onmouseover=""{0}"" ", Page.CreateShowToolTipCall(Value)))
          .Append(String.Format("onmouseleave=""{0}"" ", Page.CreateHideToolTipCall))
        End If
        .Append(" class='" & If(WrapText, "Base_TextLiteral_Wrapped", "Base_TextLiteral_SingleLine") & "' style='" & lStyleProperties.ToCssDeclaration & "'>")
        ' Italics come from an <i> wrapper rather than a CSS rule, unlike bold.
        If Italic Then .Append("<i>")
        ' Encoding happens before the newline replacement, so the inserted <br> tags stay
        ' unescaped. For example, "a<b", NewLine, "c" becomes "a&lt;b<br>c". Only
        ' Environment.NewLine is replaced, so any other line break is left as is.
        .Append(System.Net.WebUtility.HtmlEncode(Me.Value).Replace(Environment.NewLine, "<br>"))
        If Italic Then .Append("</i>")
        .Append("</div>")
      End With
    End Sub

  End Class
End Namespace
