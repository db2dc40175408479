Imports System.IO
Imports Xunit

''' <summary>The CLI's modes, through Program's own dispatch, on a repository the server created.</summary>
Public Class CliTests
  Implements IClassFixture(Of CliRepository)

  Private ReadOnly _Repository As CliRepository

  Public Sub New(pRepository As CliRepository)
    _Repository = pRepository
  End Sub

  <Fact>
  Public Sub ATableModeListsTheRepositorysEntities()
    Dim lResult = CliRepository.Run("mode=getreports", "path=" & _Repository.RepositoryPath, "format=table", "columns=Name,WorkspaceName")
    Assert.Equal(0, lResult.ExitCode)
    Assert.Matches("WorkspaceName +\| Name +\|", lResult.Output)
    Assert.Contains("Monthly Sales", lResult.Output)
    Assert.DoesNotContain("TypeName", lResult.Output)
  End Sub

  <Fact>
  Public Sub AJsonModeWithAFilterWritesOnlyTheRowsThatPass()
    Dim lResult = CliRepository.Run("mode=getexecutionlogs", "path=" & _Repository.RepositoryPath, "format=json", "maxAgeInDays=50", "filter=Result='Success'")
    Assert.Equal("", lResult.Error)
    Dim lRows = Newtonsoft.Json.Linq.JArray.Parse(lResult.Output)
    ' Of the two executions of the last 50 days, one failed.
    Assert.Equal(1, lRows.Count)
    Assert.Equal("Nightly", lRows(0)("TaskName").ToString())
    Assert.Equal("Success", lRows(0)("Result").ToString())
  End Sub
End Class
