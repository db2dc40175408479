Imports QuabeTor.Server.Persistency.Entities

Namespace Ui

  ''' <summary>
  ''' An input field for the values of one report or task parameter.
  ''' </summary>
  Friend Interface IParameterInputFieldContainer
    ReadOnly Property Parameter As Parameter
    Function GetValues() As IEnumerable(Of Expression)
    Sub SetValues(pValues As IEnumerable(Of Expression))
  End Interface

  Partial Friend MustInherit Class ParameterInputFieldContainer(Of T As ParameterInputFieldSpecification)

    Private ReadOnly Property IParameterInputFieldContainer_Parameter As Parameter Implements IParameterInputFieldContainer.Parameter
      Get
        Return Me.Parameter
      End Get
    End Property

    Protected MustOverride Function GetValues() As IEnumerable(Of Expression) Implements IParameterInputFieldContainer.GetValues
    Protected MustOverride Sub SetValues(pValues As IEnumerable(Of Expression)) Implements IParameterInputFieldContainer.SetValues

  End Class

End Namespace
