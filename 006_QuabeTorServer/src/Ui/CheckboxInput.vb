' Holds a checkbox's boolean state and renders it as an HTML checkbox input followed by an empty
' label bound to it. The browser's value comes back through the view-state interface. Setting
' Checked raises CheckedChanged only on a real change. Values arriving from view state first
' suppress the next automatic component update.
Namespace Ui
Friend Class CheckboxInput
  Inherits Input
  Implements IViewStateComponent

  Friend Event CheckedChanged()

  Private ReadOnly m_Checked As New ComponentScalarProperty(Of Boolean)(Me, False)
  Friend Property Checked As Boolean
    Get
      Return m_Checked.Value
    End Get
    Set(value As Boolean)

      ' Returning early on an equal value keeps CheckedChanged from firing and the stored value
      ' from being rewritten.
      If Checked = value Then Return

      m_Checked.Value = value
      RaiseEvent CheckedChanged()
    End Set
  End Property

  Private WriteOnly Property SuppressAutomaticComponentUpdateForNextCheckedChange As Boolean
    Set(value As Boolean)
      m_Checked.SuppressComponentUpdateOnNextValueChange = value
    End Set
  End Property

  Friend Overrides Sub AppendInnerHtmlCode(pCodeBuilder As System.Text.StringBuilder)
    With pCodeBuilder

      .Append("<input id='" & Id.ToString() & "'")
      .Append("       class='Base_CheckboxInput'")
      .Append("       type='checkbox'")
      .Append("       data-isviewstatecomponent='true'")
      .Append("       data-viewstatevalueattributename='checked'")
      .Append(If(Checked, " checked", String.Empty))
      ' The onchange handler asks Page to send a CheckedChanged request for this component.
      .Append((New Web.HtmlAttribute("onchange", Page.CreateEventHandlingRequestCall(Me, "CheckedChanged", String.Empty, String.Empty, True)).ToHtmlCode()))
      If Not Enabled Then
        .Append(" disabled")
      End If
      .Append(">")

      .Append("<label for='" & Id.ToString() & "'")
      .Append("       style='" & GetCssStyleProperties.ToCssDeclaration & "'")
      .Append("></label>")

    End With
  End Sub

  Private Sub IViewStateComponent_SetViewStateValue(pValue As String) Implements IViewStateComponent.SetViewStateValue
    ' The flag is set only when the value differs, because otherwise the setter returns early and
    ' the flag would stay set for some later change.
    If Checked <> (pValue = "true") Then SuppressAutomaticComponentUpdateForNextCheckedChange = True
    ' Only the exact string "true" counts as checked, so "True" unchecks the box.
    Checked = (pValue = "true")
  End Sub

  Private Sub IViewStateComponent_SetViewStateSelection(pStartIndex As Integer, pEndIndex As Integer) Implements IViewStateComponent.SetViewStateSelection

  End Sub
End Class
End Namespace
