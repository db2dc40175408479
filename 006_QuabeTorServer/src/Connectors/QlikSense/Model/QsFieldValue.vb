' Wraps a QsDual for conversion to field-value JSON.
Namespace Connectors.QlikSense.Model
Friend Class QsFieldValue

#Region "Instantiation"

  Friend Sub New(ByVal pValue As QsDual)
    Me.Value = pValue
  End Sub

  Friend Function ToJsonObject() As Json.JsonObject
    Dim lIntoJsonObject As New Json.JsonObject
    ' qNumber is written only for numeric values: number 5 with text "5" gives qNumber 5,
    ' qIsNumeric True, qText "5", while text "abc" gives only qIsNumeric False and qText "abc".
    If Me.Value.IsNumeric Then
      lIntoJsonObject("qNumber") = Me.Value.Number
    End If
    lIntoJsonObject("qIsNumeric") = Me.Value.IsNumeric
    lIntoJsonObject("qText") = Me.Value.Text
    Return lIntoJsonObject
  End Function

#End Region

#Region "Value"

  Private _Value As QsDual = Nothing
  Friend Property Value As QsDual
    Get
      Return _Value
    End Get
    Set(ByVal pValue As QsDual)
      _Value = pValue
    End Set
  End Property

#End Region

End Class
End Namespace
