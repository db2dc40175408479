' Starts the designer from one encrypted command-line argument. That argument decrypts to XML
' whose root element carries the report and workspace ids, the language code, the server root URL
' and a service token, and these fill the shared RuntimeContext. The server connector built from
' that data then fetches the user's theme, which sets the logo, icon and colours in UiSupporter.
' The steps must run in this order because the theme request needs the connector. Only after that
' does the splash form run, followed by the main form.
Imports QuabeTor.Designer.Connectors
Imports QuabeTor.Designer.Cryptography
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Localization
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Ui
Imports System.Net
Imports System.Net.Security
Imports System.Xml

Module Program

#Region "Methods"

    <STAThread()>
    Sub Main()
        Dim pXmlDocument As XmlDocument = Nothing
        Dim pXmlElement As XmlElement = Nothing

        RuntimeContext.Initialize()

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' With no argument the process shows the error and ends with exit code 1, so nothing below
        ' runs without an argument.
        If My.Application.CommandLineArgs.Count = 0 Then
            MessageBox.Show("Mail & Deploy Designer can only be started from the Management Service in the web browser.", "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Environment.Exit(1)
        End If

        pXmlDocument = New XmlDocument()
        ' Only the first argument is used, and the decrypted text must be well-formed XML or
        ' LoadXml throws.
        pXmlDocument.LoadXml(CryptographySupporter.DecryptText(My.Application.CommandLineArgs.First))
        pXmlElement = pXmlDocument.DocumentElement
        ' GetAttribute returns an empty string for a missing attribute, and New Guid then throws a
        ' FormatException, so both ids are required.
        RuntimeContext.ReportId = New Guid(pXmlElement.GetAttribute("ReportId"))
        RuntimeContext.WorkspaceId = New Guid(pXmlElement.GetAttribute("WorkspaceId"))
        RuntimeContext.LanguageCode = pXmlElement.GetAttribute("LanguageCode")
        RuntimeContext.LanguageDictionary = New LanguageDictionary(RuntimeContext.LanguageCode)
        RuntimeContext.ServerConnector = New ServerConnector(pXmlElement.GetAttribute("RootUrl"), pXmlElement.GetAttribute("ServiceToken"))
        pXmlElement = Nothing

        ' The theme must be loaded here, after the connector exists and before any form is shown,
        ' because every following setting reads from it.
        UiSupporter.Theme = New Theme(RuntimeContext.ServerConnector.GetUserThemeContent.Value)
        ' The Logo and Icon settings hold Base64 image bytes, so a malformed value throws a
        ' FormatException during startup.
        UiSupporter.ThemeImage = ImageSupporter.ConvertToImage(Convert.FromBase64String(UiSupporter.Theme.Settings("Theme.General.Logo")))
        UiSupporter.ThemeIcon = ImageSupporter.ConvertToIcon(Convert.FromBase64String(UiSupporter.Theme.Settings("Theme.General.Icon")))
        UiSupporter.ThemeSplashFormTextColor = ColorSupporter.ConvertToColor(UiSupporter.Theme.Settings("Theme.Designer.SplashForm.TextColor"))
        UiSupporter.ThemeSplashFormBackgroundColor = ColorSupporter.ConvertToColor(UiSupporter.Theme.Settings("Theme.Designer.SplashForm.BackgroundColor"))
        UiSupporter.ThemeAreaTextColor = ColorSupporter.ConvertToColor(UiSupporter.Theme.Settings("Theme.Designer.Area.TextColor"))
        UiSupporter.ThemeAreaBackgroundColor = ColorSupporter.ConvertToColor(UiSupporter.Theme.Settings("Theme.Designer.Area.BackgroundColor"))

        ' Application.Run blocks until the splash form closes.
        Application.Run(New SplashForm())

        ' A second message loop then runs whatever form RuntimeContext.MainForm holds at that
        ' moment.
        Application.Run(RuntimeContext.MainForm)
    End Sub

#End Region

End Module
