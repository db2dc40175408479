' Renders a bounded integer as an HTML number input and reads the browser's value back through the
' view state interface. The constructor fixes the bounds, which AppendInnerHtmlCode writes as min
' and max next to the current value. Incoming view state values are clamped into those bounds
' before being stored.
Namespace Ui
  Friend Class NumberInput
    Inherits SizableInput
    Implements IViewStateComponent

    Friend Event LostFocus()

    ''' <summary>
    ''' Starts at 0 even when 0 lies outside the bounds. Only view state input is clamped; the Value
    ''' setter stores anything.
    ''' </summary>
    Private ReadOnly m_Value As New ComponentScalarProperty(Of Integer)(Me, 0)

    ''' <summary>
    ''' The constructor overwrites both defaults.
    ''' </summary>
    Private _MinimumValue As Integer = Integer.MinValue
    Private _MaximumValue As Integer = Integer.MinValue

    Friend Property Value As Integer
      Get
        Value = m_Value.Value
      End Get
      Set(ByVal pValue As Integer)
        m_Value.Value = pValue
      End Set
    End Property

    Private ReadOnly Property MinimumValue As Integer
      Get
        MinimumValue = _MinimumValue
      End Get
    End Property

    Private ReadOnly Property MaximumValue As Integer
      Get
        MaximumValue = _MaximumValue
      End Get
    End Property

    Friend Sub New(ByVal pMinimumValue As Integer, ByVal pMaximumValue As Integer)
      _MinimumValue = pMinimumValue
      _MaximumValue = pMaximumValue
    End Sub

    Friend Overrides Sub AppendInnerHtmlCode(ByVal pCodeBuilder As System.Text.StringBuilder)
      With pCodeBuilder
        .Append("<input id='" & Id.ToString() & "'")
        .Append("       class='Base_NumberInput'")
        .Append("       type='number'")
        .Append("       data-isviewstatecomponent='true'")
        .Append("       data-viewstatevalueattributename='value'")
        .Append("       style='" & GetCssStyleProperties().ToCssDeclaration() & "'")
        ' The "0" format with invariant culture gives plain digits with a leading minus, which the
        ' browser's number parser reads whatever the server culture is.
        .Append("       value='" & Value.ToString("0", System.Globalization.CultureInfo.InvariantCulture) & "'")
        .Append("       min='" & MinimumValue.ToString("0", System.Globalization.CultureInfo.InvariantCulture) & "'")
        .Append("       max='" & MaximumValue.ToString("0", System.Globalization.CultureInfo.InvariantCulture) & "'")
        ' Leaving the field asks the page to raise LostFocus for this component on the server.
        .Append("       onblur=""" & Page.CreateEventHandlingRequestCall(Me, "LostFocus", String.Empty, String.Empty, True) & """")
        If Not Me.Enabled Then
          .Append(" disabled")
        End If
        .Append(">")
      End With
    End Sub

    Private Sub IViewStateComponent_SetViewStateValue(ByVal pValue As String) Implements IViewStateComponent.SetViewStateValue
      ' An emptied field falls back to the minimum. The browser's blank field then no longer
      ' matches the stored value, so an update is forced.
      If pValue = String.Empty Then
        Value = MinimumValue
        ForceUpdate()
      Else
        ' Text that is not a number makes Double.Parse throw. Parsed values, decimals and
        ' exponents included, are clamped and rounded: with bounds 1 and 10, "15" becomes 10.
        Dim lValue As Double = Double.Parse(pValue, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
        If lValue < MinimumValue Then lValue = MinimumValue
        If lValue > MaximumValue Then lValue = MaximumValue
        ' Convert.ToInt32 rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4.
        Value = Convert.ToInt32(lValue)
      End If
    End Sub

    ''' <summary>
    ''' Selection is not tracked for a number input, so reported ranges are ignored.
    ''' </summary>
    Private Sub IViewStateComponent_SetViewStateSelection(ByVal pStartIndex As Integer, ByVal pEndIndex As Integer) Implements IViewStateComponent.SetViewStateSelection
    End Sub
  End Class
End Namespace
