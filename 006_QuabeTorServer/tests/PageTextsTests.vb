Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The texts and icons of the pages: every phrase the sheets and dialogs ask for is in the dictionary.</summary>
Partial Public Class PagesTests

  ''' <summary>Asserts that an answer (or page) shows the text and no phrase key or unfilled placeholder.</summary>
  Private Shared Sub AssertShows(pAnswer As String, pText As String)
    Assert.Contains(pText, pAnswer)
    Assert.DoesNotContain("[@", pAnswer)
    Assert.DoesNotContain("%0%", pAnswer)
  End Sub

  <Fact>
  Public Sub TheSheetsDialogsAndHubShowTheirTextsAndTheIconFonts()
    Using lServer As New PagesServer
      Const lManagement = "http://localhost:14999/Management/"
      Dim lPage As New PageSession(lManagement, "admin", lServer.AdministratorPassword)
      ' The icon fonts come with the page as woff2 data, and the symbols' classes use them.
      For Each lFamily In {"Base_Symbol", "Base_SymbolBrand"}
        Dim lFont = Convert.FromBase64String(Regex.Match(lPage.Html, "@font-face\{font-family:" & lFamily & ";[^}]*base64,([A-Za-z0-9+/=]+)\)").Groups(1).Value)
        Assert.Equal("wOF2", System.Text.Encoding.ASCII.GetString(lFont, 0, 4))
      Next
      Assert.Contains(".Base_Symbol{font-family:Base_Symbol,Base_SymbolBrand;", lPage.Html)
      AssertShows(lPage.Html, ">Version 3.6.9<")
      For Each lSheet In {"Users", "User Groups", "Variables", "Modules", "Workspaces", "Datasources", "Reports", "Tasks", "Alerts", "Subscriptions",
                          "Value Tables", "Connections", "Authorizations", "Execution Status", "Execution Calendar", "Settings", "Preferences"}
        AssertShows(lPage.Click(lSheet), lSheet)
      Next
      lPage.Click("Settings")
      AssertShows(lPage.ClickTile("License"), "License Configuration")
      lPage.Click("Activation")
      AssertShows(lPage.Click("Activate", New Dictionary(Of String, String) From {{lPage.FindInput(">Activation Code<"), "no code"}}), "Activation code invalid.")

      ' A MySQL datasource's connection test, and a QlikView document's test and cache.
      lPage = New PageSession(lManagement, "admin", lServer.AdministratorPassword)
      lPage.Click("Datasources")
      lPage.Click("Create")
      lPage.ClickRow("My Sql Database Datasource")
      Assert.Matches("Exception when connecting\.|Connection successful\.", lPage.Click("Test Connection"))
      AssertShows(lPage.Html, "Test Connection")
      lPage = New PageSession(lManagement, "admin", lServer.AdministratorPassword)
      lPage.Click("Datasources")
      lPage.Click("Create")
      lPage.ClickRow("Qlik View Local Document Datasource")
      Dim lDocument = "C:" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sample", "Sample.qvw").Replace("/", "\")
      lPage.Click("Save And Close", New Dictionary(Of String, String) From {{lPage.FindFirstWindowTextInput(), "Sales"}, {lPage.FindInput(">Qvw Path<"), lDocument}})
      lPage = New PageSession(lManagement, "admin", lServer.AdministratorPassword)
      lPage.Click("Datasources")
      AssertShows(lPage.Click("Test Connection"), "Connection successful.")
      AssertShows(lPage.Click("Rebuild Cache"), "Cache successfully rebuilt.")

      ' A task: started, then an action of it, the action types, and the enum values of the action windows.
      lPage.Click("Reports")
      lPage.Click("HTML Report")
      lPage.Click("Save And Close", New Dictionary(Of String, String) From {{lPage.FindFirstWindowTextInput(), "Monthly"}})
      lPage.Click("Tasks")
      lPage.Click("Create")
      lPage.Click("Save And Close", New Dictionary(Of String, String) From {{lPage.FindFirstWindowTextInput(), "Nightly"}})
      AssertShows(lPage.Click("Start"), "Task execution requested.")
      lPage.Click("Edit")
      lPage.Click("Actions")
      Const lEditor = "data-controltype='ActionHierarchyEditor'"
      Dim lTypes = lPage.Click("Create", pAfter:=lEditor)
      AssertShows(lTypes, "Convert Content Action")
      AssertShows(lTypes, "Filter Datasource Field Action")
      lPage.ClickRow("Create Report Document Action")
      Dim lReport = lPage.FindInput(">Report<")
      AssertShows(lPage.Click("Save And Close", New Dictionary(Of String, String) From {
        {lPage.FindInput(">Report Document Name<"), "Sales"},
        {lReport, Regex.Match(lPage.Html.Substring(lPage.Html.IndexOf(lReport)), "<option value='([^']*)'[^>]*>Monthly<").Groups(1).Value}}, "New Create Report Document Action"), "Create Report Document Sales from Report Monthly")
      For Each lAction In New Dictionary(Of String, String) From {{"Merge Report Document Action", "Append Content To Report Document"}, {"Upload Content To Ftp Action", "Username Password"},
                                                                  {"Upload Content To Share Point Action", "On Premise High Trust"}, {"Write Text File Action", "Append To File"}}
        lPage.Click("Create", pAfter:=lEditor)
        AssertShows(lPage.ClickRow(lAction.Key), lAction.Value)
      Next

      ' An execution plan of the calendar type without a calendar fails its validation.
      lPage = New PageSession(lManagement, "admin", lServer.AdministratorPassword)
      lPage.Click("Tasks")
      lPage.Click("Edit")
      lPage.Click("Execution Plans")
      lPage.Click("Create", pAfter:=">Frequency<")
      AssertShows(lPage.Click("Save And Close", New Dictionary(Of String, String) From {{lPage.FindInput(">Type<"), "7"}}, "New Execution Plan"), "Calendar Cannot Be Empty")

      ' The enum values of a value table and of a workspace authorization's permissions.
      lPage.Click("Value Tables")
      AssertShows(lPage.Click("Create"), "Custom Username Or Windows Account Name")
      lPage.Click("Authorizations")
      lPage.Click("Create")
      lPage.ClickRow("Workspace Authorization")
      AssertShows(lPage.Click("Add", pAfter:=">Permissions<"), "Specify Custom Sender And Reply To E Mail Addresses")

      Dim lHub As New PageSession("http://localhost:14999/Hub/", "admin", lServer.AdministratorPassword)
      lHub.Click("Activate")
      lHub = New PageSession("http://localhost:14999/Hub/", "admin", lServer.AdministratorPassword)
      AssertShows(lHub.Html, ">Version 3.6.9<")
      AssertShows(lHub.Click("Reports"), "Monthly")
      AssertShows(lHub.Click("Tasks"), "Nightly")
    End Using
  End Sub

  ''' <summary>A field shows a text with an entity as it is written, so that saving the page keeps it.</summary>
  <Fact>
  Public Sub AFieldShowsATextWithAnEntityAsWritten()
    Dim lHtml = (New QuabeTor.Server.Ui.TextInput With {.Text = "R&amp;D"}).ToInnerHtmlCode()
    Assert.Equal("R&amp;D", Net.WebUtility.HtmlDecode(Regex.Match(lHtml, "value=""([^""]*)""").Groups(1).Value))
  End Sub

End Class
