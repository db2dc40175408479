' Base for one style property of a component, which is either left unset, kept as it was, given a
' constant value or computed by an expression. The Set methods switch the mode and clear whatever
' the new mode does not use, and ApplyToEffectiveStyleProperty later transfers the chosen
' behaviour onto an effective style property. Subclasses supply the typed constant storage through
' the four abstract members.
Imports QuabeTor.Server.Compilers
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Model
Imports QuabeTor.Server.Styling

Namespace Persistency.Entities
 Friend MustInherit Class StyleProperty
  Inherits ComponentEntity

#Region "Persistent properties"
  <EntityProperty()>
  Friend Property ApplicationMode As StylePropertyApplicationMode

  <EntityProperty()>
  Friend Property Expression As Expression
#End Region

#Region "Not persistent properties"
#End Region

#Region "Construction and disposal"
  Protected Sub New()
    ApplicationMode = StylePropertyApplicationMode.DoNotSet
    Me.Expression = Nothing
  End Sub
#End Region

#Region "Finalization"
#End Region

#Region "Public interface"
  ''' <summary>
  ''' Every Set method except SetConstant restores the default constant and every one except
  ''' SetExpression clears Expression, so only the data of the current mode is kept.
  ''' </summary>
  Friend Sub SetDoNotSet()
    ApplicationMode = StylePropertyApplicationMode.DoNotSet
    Me.Expression = Nothing
    SetDefaultConstant()
  End Sub

  Friend Sub SetKeepOriginal()
    ApplicationMode = StylePropertyApplicationMode.KeepOriginal
    Me.Expression = Nothing
    SetDefaultConstant()
  End Sub

  Friend Sub SetConstant(pValue As Object)
    ApplicationMode = StylePropertyApplicationMode.Constant
    Me.Expression = Nothing
    SetConstantAsObject(pValue)
  End Sub

  Friend Sub SetExpression(pExpression As Expression)
    ApplicationMode = StylePropertyApplicationMode.Expression
    Me.Expression = pExpression
    SetDefaultConstant()
  End Sub

  Friend Sub ApplyToEffectiveStyleProperty(pEffectiveStyleProperty As EffectiveStylePropertyBase, ParamArray pExpressionParameterValues() As Expression.ExpressionParameterValue)
    Dim vEvaluationResult As Object = Nothing

    Select Case ApplicationMode
      Case StylePropertyApplicationMode.DoNotSet : pEffectiveStyleProperty.SetDoNotSet()
      Case StylePropertyApplicationMode.Constant : pEffectiveStyleProperty.SetValueAsObject(GetConstantAsObject)
      Case StylePropertyApplicationMode.Expression
        vEvaluationResult = Me.Expression.EvaluateScalar(pExpressionParameterValues)
        ' An expression can yield the keep-original indicator to leave the effective property
        ' untouched for this evaluation; any other result, including Nothing, is assigned.
        If vEvaluationResult Is Nothing OrElse Not TypeOf vEvaluationResult Is ExpressionCompilerTypeProvider.ExpressionKeepOriginalStylePropertyValueIndicator Then pEffectiveStyleProperty.SetValueAsObject(vEvaluationResult)
      ' KeepOriginal leaves the effective property unchanged, whereas DoNotSet actively marks it
      ' unset.
      Case StylePropertyApplicationMode.KeepOriginal 'Do nothing.
    End Select
  End Sub

  Protected MustOverride Function GetConstantAsObject() As Object

  Protected MustOverride Sub SetConstantAsObject(pValue As Object)

  Protected MustOverride Function GetDefaultConstant() As Object

  Protected MustOverride Sub SetDefaultConstant()
#End Region

#Region "Nested types"
  Friend Enum StylePropertyApplicationMode As Byte
    DoNotSet = 0
    KeepOriginal = 1
    Constant = 2
    Expression = 3
  End Enum
#End Region

End Class
End Namespace
