' Base types for parameter input fields that hold a variable-length stack of child input fields,
' one per value. The generic container stores the parameter and its specification, asks the
' subclass to create the first child, and then gives each child remove and add buttons. The
' expression-source layer evaluates the specification's expressions once to get the selectable
' values. The drop-down container builds one drop-down per value from those values and converts
' between selections and constant expressions.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Services

Namespace Ui

  Partial Friend MustInherit Class ParameterInputFieldContainer(Of T As ParameterInputFieldSpecification)

    Inherits InputField
    Implements IParameterInputFieldContainer

    ''' <summary>
    ''' Both properties are set before CreateInputField is called, because subclasses read
    ''' Specification while building a child.
    ''' </summary>
    Protected ReadOnly Property Parameter As Parameter = Nothing
    Protected ReadOnly Property Specification As T = Nothing

    Protected MustOverride Sub CreateInputField()

#Region "Protected Methods"

    Protected ReadOnly Property InputFieldContainer As Container
      Get
        Return DirectCast(FieldComponents.First, Container)
      End Get
    End Property

#End Region

#Region "Friend Methods"

    Friend Sub New(pParameter As Parameter)
      MyBase.New(pParameter.Name,
                 New Container(ComponentLength.FromPercentage(100),
                               ComponentLength.FromAutomatic(),
                               ControlStackDirection.Vertical,
                               5,
                               ControlHorizontalAlignment.Left,
                               ControlVerticalAlignment.Top))
      Me.Parameter = pParameter
      Me.Specification = pParameter.InputFieldSpecification
      Me.CreateInputField()
      ' Must run after CreateInputField so the first child gets its buttons.
      Me.UpdateInputFields()
    End Sub

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' Rebuilds the buttons of every child. With three children, each gets a remove button keyed
    ''' "0", "1" or "2". Only index 2 gets an add button, and only if multiple values are allowed. A
    ''' single child gets no remove button, so at least one always remains.
    ''' </summary>
    Protected Sub UpdateInputFields()
      For xIndex = 0 To Me.InputFieldContainer.Components.Count - 1
        With Me.InputFieldContainer.Components(xIndex).CastAs(Of InputField)
          ' Clears earlier custom buttons so that repeated calls do not stack duplicate buttons.
          .RemoveCustomButtons()
          With .Buttons
            If Me.InputFieldContainer.Components.Count <> 1 Then
              .Add(New Button(Symbol.Remove, "Click this button to remove this value."))
              ' The index is stored as the button key. The remove handler converts it back to a
              ' position, so keys are reassigned after every change.
              .Last.Key = xIndex.ToString
              AddHandler .Last.Clicked, AddressOf InputField_RemoveButton_Clicked
            End If
            If (xIndex = Me.InputFieldContainer.Components.Count - 1) AndAlso (Me.Specification.AllowMultipleValues) Then
              .Add(New Button(Symbol.Add, "Click this button to add a new value."))
              AddHandler .Last.Clicked, AddressOf InputField_AddButton_Clicked
            End If
          End With
        End With
      Next
    End Sub

#End Region

#Region "Private Methods"

    Private Sub InputField_AddButton_Clicked(pSender As String)
      Me.CreateInputField()
      Me.UpdateInputFields()
    End Sub

    Private Sub InputField_RemoveButton_Clicked(pSender As String)
      ' pSender carries the key set in UpdateInputFields, which is the child's current index.
      ' UpdateInputFields then renumbers the remaining children.
      Me.InputFieldContainer.Components.RemoveAt(Convert.ToInt32(pSender))
      Me.UpdateInputFields()
    End Sub

#End Region

  End Class

  Friend MustInherit Class ExpressionSourceParameterInputFieldContainer(Of T As ExpressionSourceParameterInputFieldSpecification)

    Inherits ParameterInputFieldContainer(Of T)

    ''' <summary>
    ''' Evaluated lazily and cached for the life of the container, so every drop-down created later
    ''' shares one evaluation.
    ''' </summary>
    Private m_Values As IEnumerable(Of Object) = Nothing
    Protected ReadOnly Property Values As IEnumerable(Of Object)
      Get
        If Me.m_Values Is Nothing Then
          Me.m_Values = New List(Of Object)
          ' The expressions are fetched for the user of the current service request, and every
          ' result of each expression is appended in order.
          For Each xExpression In Me.Specification.Source.GetExpressions(ServiceRequestContext.User)
            DirectCast(Me.m_Values, List(Of Object)).AddRange(
              xExpression.Evaluate())
          Next
        End If
        Return Me.m_Values
      End Get
    End Property

#Region "Friend Methods"

    Friend Sub New(pParameter As Parameter)
      MyBase.New(pParameter)
    End Sub

#End Region

  End Class

  Friend Class DropDownParameterInputFieldContainer

    Inherits ExpressionSourceParameterInputFieldContainer(Of DropDownParameterInputFieldSpecification)

#Region "Friend Methods"

    Friend Sub New(pParameter As Parameter)
      MyBase.New(pParameter)
    End Sub

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' Children with no selection are skipped, so three drop-downs with one left empty give two
    ''' constant expressions.
    ''' </summary>
    Protected Overrides Function GetValues() As IEnumerable(Of Expression)
      Dim xExpressions As New EntityList(Of Expression)
      For Each xChildComponent In Me.InputFieldContainer.Components
        With DirectCast(xChildComponent, DropDownField)
          If .SelectedItem IsNot Nothing Then
            xExpressions.Add(Expression.FromConstant(.SelectedItem.Tag))
          End If
        End With
      Next
      Return xExpressions
    End Function

    Protected Overrides Sub SetValues(pValues As IEnumerable(Of Expression))
      ' Rebuilds the children from scratch: one drop-down per value, each selected by the value's
      ' scalar result. An empty input leaves the container with no children.
      Me.InputFieldContainer.Components.Clear()
      For Each xValue In pValues
        Me.CreateInputField()
        Me.InputFieldContainer.Components.Last.CastAs(Of DropDownField).SelectItemByTag(
          xValue.EvaluateScalar())
      Next
    End Sub

#End Region

    Protected Overrides Sub CreateInputField()
      Dim xDropDownField As DropDownField = Nothing

      xDropDownField = New DropDownField(String.Empty)
      xDropDownField.DisplayTitle = False
      For Each xValue In Me.Values
        ' Each item gets a fresh GUID key, so keys stay unique even when two values have the same
        ' text. The raw value is the tag, which is what SelectItemByTag and GetValues use.
        xDropDownField.Items.Add(New DropDownInput.DropDownItem(Guid.NewGuid.ToString, xValue.ToString, xValue))
      Next

      Me.InputFieldContainer.Components.Add(xDropDownField)
    End Sub

  End Class

End Namespace
