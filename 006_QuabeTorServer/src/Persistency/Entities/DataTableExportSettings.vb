' Base for export settings entities. EvaluateExpressions turns each Expression found in the entity
' or its components into a constant holding its current value, so that later reads see fixed
' values.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
#Region "DataTableExportSettings"

Friend MustInherit Class DataTableExportSettings

  Inherits ComponentEntity

#Region "Constructors"

  Protected Sub New()

  End Sub

#End Region

#Region "Methods"

  Friend Sub EvaluateExpressions()

    Dim lExpressionValue As Object = Nothing

    ' The entity itself is included, so a settings object that is an Expression is frozen as well.
    For Each lComponent In GetComponentsAndSelf()
      If lComponent IsNot Nothing Then
        If TypeOf lComponent Is Expression Then
          With lComponent.CastAs(Of Expression)
            lExpressionValue = .Evaluate()
            ' Expressions that evaluate to Nothing keep their original form.
            If lExpressionValue IsNot Nothing Then
              ' The constant is copied into the existing Expression object, so anything that
              ' refers to that component sees the new value.
              .CopyFrom(Expression.FromConstant(lExpressionValue))
            End If
          End With
        End If
      End If
    Next

  End Sub

#End Region

End Class

#End Region
End Namespace
