Imports QuabeTor.Server.Compilers
Imports QuabeTor.Server.Persistency.Entities
Imports Xunit

''' <summary>
''' The designer's Validate syntax: the expression compiled with the modules, and compiler errors
''' mapped back to the lines of the listing that the designer shows.
''' </summary>
<Collection("Server")>
Public Class ExpressionCompilerTests
  Implements IClassFixture(Of RuntimeFixture)

  Public Sub New(pFixture As RuntimeFixture)
  End Sub

  Private Shared ReadOnly Property GlobalModules As GlobalModule()
    Get
      Return {New GlobalModule With {.Id = Guid.NewGuid(), .Name = "Format", .Code = "Public Function Pct(v As Double) As String" & vbLf & "    Return v.ToString(""0.0"") & ""%""" & vbLf & "End Function"}}
    End Get
  End Property

  <Fact>
  Public Sub AValidExpressionWithAGlobalModuleCompiles()
    ExpressionCompiler.ValidateSyntax(Expression.FromCode("1 = 1"), Nothing, GlobalModules)
    ExpressionCompiler.ValidateSyntax(Expression.FromCode("Pct(12.5) & [CycleValue].[Region]"), Nothing, GlobalModules)
  End Sub

  <Fact>
  Public Sub ValidatingAnExpressionDoesNotRunIt()
    ExpressionCompiler.ValidateSyntax(Expression.FromCode("Pct(CDbl([CycleValue].[Rate]))"), Nothing, GlobalModules)
  End Sub

  <Fact>
  Public Sub AnInvalidExpressionGivesTheCompilersMessageAtItsLineInTheListing()
    Dim lException = Assert.Throws(Of ExpressionCompilerException)(Sub() ExpressionCompiler.ValidateSyntax(Expression.FromCode("1 = "), Nothing, GlobalModules))

    Dim lLines = lException.Code.Split({Environment.NewLine}, StringSplitOptions.None)
    Assert.Equal("1 = ", lLines(lException.ErrorMessageLineNumbers.Single() - 1))
    Assert.Contains("Expression expected", lException.ErrorMessages.Single())
  End Sub

End Class
