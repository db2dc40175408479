' A field that wraps a single NumberInput bounded by the given minimum and maximum. It exposes the
' input's integer Value and re-raises the input's LostFocus as its own event.
Namespace Ui
Friend Class NumberField
  Inherits InputField

#Region "Events"

  Friend Event LostFocus()

#End Region

#Region "Properties"

  Private ReadOnly Property Input As NumberInput
    Get
      Return FieldComponents.First.CastAs(Of NumberInput)
    End Get
  End Property

  Friend Property Value As Integer
    Get
      Return Input.Value
    End Get
    Set(ByVal pValue As Integer)
      Input.Value = pValue
    End Set
  End Property

#End Region

#Region "Methods"

#Region "Construction and Destruction"

  Friend Sub New(ByVal pTitle As String,
                 ByVal pMinimumValue As Integer,
                 ByVal pMaximumValue As Integer)
    MyBase.New(pTitle, New NumberInput(pMinimumValue, pMaximumValue))

    ' The lambda forwards the inner event, so callers never need the private Input.
    AddHandler Input.LostFocus, Sub() RaiseEvent LostFocus()
  End Sub

#End Region

#End Region

End Class
End Namespace
