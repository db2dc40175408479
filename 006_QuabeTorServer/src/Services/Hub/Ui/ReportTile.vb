' Builds one tile for a report: a header with a symbol for the report's kind, the report's name
' and description, and a row of two buttons. Child components are found by position, so the
' constructor must add them in the order the accessors in the region expect. Button visibility
' follows the permissions in the EffectiveReportAuthorization. Clicking either button opens a
' window on the page that hosts the tile.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Security
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Runtime

Namespace Services.Hub.Ui

  Friend Class ReportTile
    Inherits Control

#Region "Child components"

    ''' <summary>
    ''' Each accessor in this region reads a fixed index. The header container is child 0 and the
    ''' button row is child 1. The symbol and label are header indices 0 and 1, and the request and
    ''' subscribe buttons are button indices 0 and 1.
    ''' </summary>
    Private ReadOnly Property HeaderContainer As Container
      Get
        Return ChildComponents(0).CastAs(Of Container)()
      End Get
    End Property

    Private ReadOnly Property HeaderContainer_Symbol As Symbol
      Get
        Return HeaderContainer.Components(0).CastAs(Of Symbol)()
      End Get
    End Property

    Private ReadOnly Property HeaderContainer_NameAndDescriptionLabel As Label
      Get
        Return HeaderContainer.Components(1).CastAs(Of Label)()
      End Get
    End Property

    Private ReadOnly Property ButtonRow As ButtonRow
      Get
        Return ChildComponents(1).CastAs(Of ButtonRow)()
      End Get
    End Property

    Private ReadOnly Property ButtonRow_RequestReportDocument As Button
      Get
        Return ButtonRow.Buttons(0)
      End Get
    End Property

    Private ReadOnly Property ButtonRow_CreateSubscription As Button
      Get
        Return ButtonRow.Buttons(1)
      End Get
    End Property

#End Region

    Private _Authorization As EffectiveReportAuthorization = Nothing

    Private ReadOnly Property Authorization As EffectiveReportAuthorization
      Get
        Return _Authorization
      End Get
    End Property

    Friend Sub New(pAuthorization As EffectiveReportAuthorization)
      ChildComponents.AddItems(
        New Container(ComponentLength.FromPercentage(100), ComponentLength.FromAutomatic(), ControlStackDirection.Horizontal, 10, ControlHorizontalAlignment.Left, ControlVerticalAlignment.Top),
        New ButtonRow
      )


      With HeaderContainer.Components

        ' Matching is on the exact runtime type, so a subclass of a listed report type matches no
        ' case.
        Select Case pAuthorization.Report.GetType()
          Case GetType(CsvReport)
            .Add(Symbol.CsvFile)
          Case GetType(MicrosoftExcelReport)
            .Add(Symbol.MicrosoftExcelWorkbook)
          Case GetType(MicrosoftPowerPointReport)
            .Add(Symbol.MicrosoftPowerPointPresentation)
          Case GetType(MicrosoftWordReport)
            .Add(Symbol.MicrosoftWordDocument)
          Case GetType(HtmlReport)
            .Add(Symbol.Html)
          Case GetType(ImageReport)
            .Add(Symbol.ImageFile)
          Case GetType(QlikViewEmbeddedReport)
            .Add(Symbol.Report)
          Case GetType(XmlReport)
            .Add(Symbol.XmlFile)
        End Select

        ' The label's accessor reads header index 1, so it relies on the symbol added above
        ' holding index 0.
        .Add(New Label)

        HeaderContainer_NameAndDescriptionLabel.WrapText = True
        HeaderContainer_NameAndDescriptionLabel.HorizontalAlignment = HorizontalTextAlignment.Justified
        HeaderContainer_NameAndDescriptionLabel.CustomCssClassName = "HubService_ReportTile_HeaderContainer_NameAndDescriptionLabel"
      End With

      With ButtonRow.Buttons

        .Add(New Button(Symbol.Report, "[@HubService.Ui.ReportTile.RequestDocumentButton.Caption@]", "[@HubService.Ui.ReportTile.RequestDocumentButton.Tooltip@]"))
        ' The handler is attached right after its button is added because the accessor finds the
        ' button by index.
        AddHandler ButtonRow_RequestReportDocument.Clicked,
          (Sub()
             ' Reloads the report from the repository by Id rather than reusing the instance held
             ' by the authorization. Authorization is read at click time, after the constructor
             ' has assigned it.
             Page.DisplayWindow(New Window(New CreateReportDocumentRequestSheet(RuntimeContext.Repository.QueryEntity(Of Report)(Authorization.Report.Id))))
           End Sub)
        ButtonRow_RequestReportDocument.Visible = pAuthorization.GrantsPermission(ReportAuthorization.ReportPermission.Request)

        .Add(New Button(Symbol.Subscription, "[@HubService.Ui.ReportTile.CreateSubscriptionButton.Caption@]", "[@HubService.Ui.ReportTile.CreateSubscriptionButton.Tooltip@]"))
        AddHandler ButtonRow_CreateSubscription.Clicked,
          (Sub()
             ' Asks the shared manager for a window on a ReportSubscription, passing the tile's
             ' report.
             Page.DisplayWindow(HubService.EntityWindowManager.CreateWindow(GetType(ReportSubscription), Nothing, pAuthorization.Report))
           End Sub)
        ButtonRow_CreateSubscription.Visible = pAuthorization.GrantsPermission(ReportAuthorization.ReportPermission.Subscribe)

      End With

      ' The name is bolded, and each line feed in the description becomes an HTML break; for
      ' example, "Sales" LF "EU" becomes Sales<br>EU.
      HeaderContainer_NameAndDescriptionLabel.Text = "<b>" & pAuthorization.Report.Name & "</b><br>" & pAuthorization.Report.Description.Replace(vbLf, "<br>")

      _Authorization = pAuthorization

    End Sub

    Protected Overrides Function GetBoxCssClassName() As String

      Return "HubService_ReportTile"

    End Function

    ''' <summary>
    ''' A fixed absolute width of 750 with automatic height lets the tile grow with its description
    ''' and buttons, which stack vertically 10 apart.
    ''' </summary>
    Friend Overrides Function GetBoxWidth() As ComponentLength

      Return ComponentLength.FromAbsolute(750)

    End Function

    Friend Overrides Function GetBoxHeight() As ComponentLength

      Return ComponentLength.FromAutomatic

    End Function

    Friend Overrides Function GetBoxStackDirection() As ControlStackDirection

      Return ControlStackDirection.Vertical

    End Function

    Protected Overrides Function GetBoxStackSpacing() As Double

      Return 10

    End Function

    Private Sub ButtonRow_RequestReportDocument_Clicked(pSender As String)

    End Sub

  End Class

End Namespace
