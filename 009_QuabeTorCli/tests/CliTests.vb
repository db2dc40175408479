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
    Dim lResult = _Repository.Run("mode=getreports", "path=" & _Repository.RepositoryPath, "format=table", "columns=Name,WorkspaceName")
    Assert.Equal(0, lResult.ExitCode)
    Assert.Matches("WorkspaceName +\| Name +\|", lResult.Output)
    Assert.Contains("Monthly Sales", lResult.Output)
    Assert.DoesNotContain("TypeName", lResult.Output)
  End Sub

  <Fact>
  Public Sub AJsonModeWithAFilterWritesOnlyTheRowsThatPass()
    Dim lResult = _Repository.Run("mode=getexecutionlogs", "path=" & _Repository.RepositoryPath, "format=json", "maxAgeInDays=50", "filter=Result='Success'")
    Assert.Equal("", lResult.Error)
    Dim lRows = Newtonsoft.Json.Linq.JArray.Parse(lResult.Output)
    ' Of the two executions of the last 50 days, one failed.
    Assert.Equal(1, lRows.Count)
    Assert.Equal("Nightly", lRows(0)("TaskName").ToString())
    Assert.Equal("Success", lRows(0)("Result").ToString())
  End Sub

  <Fact>
  Public Sub ACleaningModeWithSilentRemovesTheOlderHistoryWithoutAsking()
    Dim lCopy = Path.Combine(_Repository.Root, "Clean.db")
    File.Copy(_Repository.RepositoryPath, lCopy, True)
    Dim lResult = _Repository.Run("mode=cleanhistory", "path=" & lCopy, "silent=true", "maxAgeInDays=30")
    Assert.Equal("", lResult.Error)
    Assert.DoesNotContain("Press Y", lResult.Output)
    ' The executions of 40 and 60 days ago go, the one of 20 days ago stays.
    Assert.Contains("2 entities (including 0 report documents) deleted", lResult.Output)
    Assert.Contains("Optimise complete", lResult.Output)
    Dim lLeft = _Repository.Run("mode=getexecutionlogs", "path=" & lCopy, "format=ndjson", "maxAgeInDays=-1", "columns=Result")
    Assert.Equal({"{""Result"":""Failed""}"}, lLeft.Output.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
  End Sub

  <Fact>
  Public Sub AServerModeRefusesATargetProtocolItCannotDeployTo()
    Dim lResult = _Repository.Run("mode=deploycontent", "apiurl=http://localhost:1/Api", "apikey=key", "workspaceid=" & Guid.NewGuid().ToString(),
                                  "entityids=" & Guid.NewGuid().ToString(), "targethost=localhost", "targetport=14999", "targetprotocol=ftp")
    Assert.Equal("The target protocol 'ftp' is not supported.", lResult.Error.Trim())
  End Sub

  <Fact>
  Public Sub AMissingParameterEndsTheRunWithTheCodesErrorAndExitCode()
    Dim lResult = _Repository.Run("path=" & _Repository.RepositoryPath)
    Assert.Equal("The parameter 'mode' is missing.", lResult.Error.Trim())
    Assert.Equal("", lResult.Output)
    ' Main exits with the exception's HResult, of which the system keeps the lowest byte.
    Assert.Equal(New Exception().HResult And &HFF, lResult.ExitCode)
    Assert.Equal("The parameter 'path' is missing.", _Repository.Run("mode=getusers").Error.Trim())
  End Sub
End Class
