' Edits a date/time parameter as a list of date fields, whose time part is enabled by the
' specification's AllowToSpecifyTime. SetValues clears the fields and adds one per expression, and
' GetValues turns each field's value back into a constant expression.
Namespace Ui
  Friend Class DateTimeParameterInputFieldContainer
    Inherits ParameterInputFieldContainer(Of Persistency.Entities.DateTimeParameterInputFieldSpecification)

#Region "Construction"

    Friend Sub New(ByVal pParameter As Persistency.Entities.Parameter)
      MyBase.New(pParameter)
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Function GetValues() As IEnumerable(Of Persistency.Entities.Expression)
      Dim qValues = New Persistency.EntityList(Of Persistency.Entities.Expression)

      For Each qDateTimeField As DateTimeField In Me.InputFieldContainer.Components
        ' Unlike the browser container, no field is skipped: every field yields an expression,
        ' whatever its value.
        qValues.Add(Persistency.Entities.Expression.FromConstant(qDateTimeField.Value))
      Next

      Return qValues

    End Function

    Protected Overrides Sub SetValues(ByVal pValues As IEnumerable(Of Persistency.Entities.Expression))
      Me.InputFieldContainer.Components.Clear()

      For Each qExpression As Persistency.Entities.Expression In pValues

        Me.CreateInputField()

        ' Relies on CreateInputField appending at the end; the expression is evaluated as a Date.
        Me.InputFieldContainer.Components.Last.CastAs(Of DateTimeField).Value = qExpression.EvaluateScalar(Of Date)()

      Next

    End Sub

    Protected Overrides Sub CreateInputField()
      Dim qDateTimeField As DateTimeField = Nothing

      ' The time option is read from the specification each time a field is created, so every
      ' field in the list uses the same setting.
      qDateTimeField = New DateTimeField(String.Empty, True, Me.Specification.CastAs(Of Persistency.Entities.DateTimeParameterInputFieldSpecification).AllowToSpecifyTime)
      qDateTimeField.DisplayTitle = False
      Me.InputFieldContainer.Components.Add(qDateTimeField)

    End Sub

#End Region

  End Class
End Namespace
