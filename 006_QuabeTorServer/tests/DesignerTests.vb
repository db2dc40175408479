Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The designer's start: the launch argument that a report's management page hands out, read by the
''' designer's own decryption and server connector against the started server.
''' </summary>
Partial Public Class PagesTests

  <Fact>
  Public Sub TheLaunchArgumentOfAReportsPageOpensTheReportInTheDesignerService()
    Using lServer As New PagesServer
      Dim lPage As New PageSession("http://localhost:14999/Management/", "admin", lServer.AdministratorPassword)
      lPage.Click("Reports")
      lPage.Click("HTML Report")
      lPage.Click("Save And Close", New Dictionary(Of String, String) From {{lPage.FindFirstWindowTextInput(), "Monthly"}})
      lPage.Click("Edit")
      Dim lArgument = Regex.Match(lPage.Html, "Designer Launch Argument</div>.*?value=""([^""]+)""", RegexOptions.Singleline).Groups(1).Value

      Dim lLaunch = XElement.Parse(QuabeTor.Designer.Cryptography.CryptographySupporter.DecryptText(lArgument))
      Assert.Equal("http://localhost:14999/Designer", CStr(lLaunch.Attribute("RootUrl")))
      QuabeTor.Designer.Runtime.RuntimeContext.WorkspaceId = New Guid(CStr(lLaunch.Attribute("WorkspaceId")))
      Dim lConnector As New QuabeTor.Designer.Connectors.ServerConnector(CStr(lLaunch.Attribute("RootUrl")), CStr(lLaunch.Attribute("ServiceToken")))
      Dim lReport = lConnector.GetReport(New Guid(CStr(lLaunch.Attribute("ReportId"))))
      Assert.IsType(Of QuabeTor.Interop.HtmlReportStructure)(lReport)
      Assert.Equal("Monthly", lReport.Name)

      ' The service answers the token's requests.
      Assert.IsType(Of QuabeTor.Interop.SuccessStructure)(WebServer.Answer(Of Object)(Net.Http.HttpMethod.Post, "Designer/?RequestType=IsAlive", "QuabeTorServiceToken", CStr(lLaunch.Attribute("ServiceToken"))))
      Assert.False(lConnector.HasValidLicense())
      Assert.Empty(lConnector.GetGlobalModules())
      Assert.Contains("'WorkspaceId' needs to be supplied", WebServer.Answer(Of QuabeTor.Interop.ExceptionStructure)(Net.Http.HttpMethod.Post, "Designer/?RequestType=GetConnections", "QuabeTorServiceToken", CStr(lLaunch.Attribute("ServiceToken"))).Message)
    End Using
  End Sub

End Class
