Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Execution
Imports QuabeTor.Server.Io
Imports QuabeTor.Server.Localization
Imports Xunit

''' <summary>The execution log's exports of its entries (the failure mail attaches the HTML document).</summary>
<Collection("Server")>
Public Class ExecutionLogTests
  Implements IClassFixture(Of RuntimeFixture)

  Public Sub New(pFixture As RuntimeFixture)
  End Sub

  <Fact>
  Public Sub TheHtmlExportShowsTheTextOfAdditionalInformationAndStackTrace()
    Dim lLog As New ExecutionLog(New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.None, Notification.NotificationType.Exception, "[@Core.Notification.GeneralException.Message@]", {}, "Field <Region> not found" & Environment.NewLine & "North & South", "at Report.Run(List<String> pValues)"))

    Dim lHtml = System.Text.Encoding.UTF8.GetString(lLog.Export(FileType.HtmlDocument, New LanguageDictionary("en")))

    Assert.Contains(">Field &lt;Region&gt; not found<br>North &amp; South<", lHtml)
    Assert.Contains(">at Report.Run(List&lt;String&gt; pValues)<", lHtml)
  End Sub

  <Fact>
  Public Sub TheCsvExportDoublesTheQuotesInsideItsFields()
    Dim lLog As New ExecutionLog(New ExecutionLogEntry(ExecutionLogEntry.ExecutionLogEntryIndentType.None, Notification.NotificationType.Exception, "[@Core.Notification.GeneralException.Message@]", {}, "Field ""Region"" not found", "at Report.Run()"))

    Dim lCsv = System.Text.Encoding.UTF8.GetString(lLog.Export(FileType.CsvFile, New LanguageDictionary("en")))

    Assert.Contains(";""Field """"Region"""" not found"";""at Report.Run()""", lCsv)
  End Sub

End Class
