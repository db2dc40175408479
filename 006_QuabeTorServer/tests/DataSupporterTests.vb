Imports QuabeTor.Server.Compilers
Imports Xunit

''' <summary>A number in an expression stands for the date whose OLE automation value it is.</summary>
Public Class DataSupporterTests

  <Fact>
  Public Sub ANumberEqualsTheDateOfThisYearItStandsFor()
    Dim lDate As New Date(2026, 12, 19)
    Assert.True(New ExpressionCompilerTypeProvider.ExpressionValue(lDate.ToOADate()) = New ExpressionCompilerTypeProvider.ExpressionValue(lDate))
  End Sub

End Class
