' Edits a browser-type parameter as a list of value fields, turning them into constant expressions
' and back. SetValues rebuilds the list by calling CreateInputField once per expression and
' filling the field that call just appended.
Namespace Ui
  Friend Class BrowserParameterInputFieldContainer
    Inherits ExpressionSourceParameterInputFieldContainer(Of Persistency.Entities.BrowserParameterInputFieldSpecification)

#Region "Construction"

    Friend Sub New(ByVal pParameter As Persistency.Entities.Parameter)
      MyBase.New(pParameter)
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Function GetValues() As IEnumerable(Of Persistency.Entities.Expression)
      Dim qValues = New Persistency.EntityList(Of Persistency.Entities.Expression)

      For Each qValueField As ValueField In Me.InputFieldContainer.Components

        ' Fields whose value is Nothing are dropped, so loading three values and clearing one
        ' yields two expressions. CObj lets the Nothing test work whatever the static type of
        ' Value.
        If (CObj(qValueField.Value) IsNot Nothing) Then qValues.Add(Persistency.Entities.Expression.FromConstant(qValueField.Value))

      Next

      Return qValues

    End Function

    Protected Overrides Sub SetValues(ByVal pValues As IEnumerable(Of Persistency.Entities.Expression))
      Me.InputFieldContainer.Components.Clear()

      For Each qExpression As Persistency.Entities.Expression In pValues

        Me.CreateInputField()

        ' Last is the field CreateInputField added in the line above, so the two calls must stay
        ' in this order.
        Me.InputFieldContainer.Components.Last.CastAs(Of ValueField).Value = qExpression.EvaluateScalar(Of Object)()

      Next

    End Sub

    Protected Overrides Sub CreateInputField()
      Dim qValueField As ValueField = Nothing

      qValueField = New ValueField(String.Empty, Me.Values)
      qValueField.DisplayTitle = False
      Me.InputFieldContainer.Components.Add(qValueField)

    End Sub

#End Region

  End Class
End Namespace
