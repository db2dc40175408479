' Expression portion that holds raw Visual Basic code and emits it unchanged.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class VbNetCodeExpressionPortion : Inherits ExpressionPortion
#Region "Properties"
    <EntityProperty()> Friend Property Code As String = String.Empty
#End Region

#Region "Constructor"
    Friend Sub New()
      MyBase.New()
    End Sub

    Friend Sub New(ByVal pCode As String)
      MyBase.New()

      Me.Code = pCode
    End Sub
#End Region
#Region "Methods"
    ''' <summary>
    ''' Turns a constant into source text via VbNetCompiler.GetLiteral and wraps that text as code.
    ''' </summary>
    Friend Overloads Shared Function FromConstant(pValue As Object) As VbNetCodeExpressionPortion
      Return New VbNetCodeExpressionPortion(Compilers.VbNetCompiler.GetLiteral(pValue))
    End Function

    ''' <summary>
    ''' Unlike the datasource portions, no bracket syntax is added.
    ''' </summary>
    Friend Overrides Function ToCode() As String
      Return Me.Code
    End Function
#End Region
  End Class
End Namespace
