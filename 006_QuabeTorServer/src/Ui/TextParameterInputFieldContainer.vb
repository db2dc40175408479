' Edits a text parameter as a list of untitled text fields, each holding one value. SetValues
' clears the list and adds a field per expression, evaluated as a String. GetValues returns one
' constant expression per field.
Namespace Ui
  Friend Class TextParameterInputFieldContainer
    Inherits ParameterInputFieldContainer(Of Persistency.Entities.TextParameterInputFieldSpecification)

#Region "Construction"

    Friend Sub New(ByVal pParameter As Persistency.Entities.Parameter)
      MyBase.New(pParameter)
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Function GetValues() As IEnumerable(Of Persistency.Entities.Expression)
      Dim qValues = New Persistency.EntityList(Of Persistency.Entities.Expression)

      For Each qTextField As TextField In Me.InputFieldContainer.Components
        ' Every field counts, so a blank text box still produces an expression.
        qValues.Add(Persistency.Entities.Expression.FromConstant(qTextField.Text))
      Next

      Return qValues

    End Function

    Protected Overrides Sub SetValues(ByVal pValues As IEnumerable(Of Persistency.Entities.Expression))
      Me.InputFieldContainer.Components.Clear()

      For Each qExpression As Persistency.Entities.Expression In pValues

        Me.CreateInputField()

        ' Last is the field just appended by CreateInputField, which keeps each field paired with
        ' its expression.
        Me.InputFieldContainer.Components.Last.CastAs(Of TextField).Text = qExpression.EvaluateScalar(Of String)()

      Next

    End Sub

    Protected Overrides Sub CreateInputField()
      Dim qTextField As TextField = Nothing

      qTextField = New TextField(String.Empty)
      qTextField.DisplayTitle = False
      Me.InputFieldContainer.Components.Add(qTextField)

    End Sub

#End Region

  End Class
End Namespace
