' Provides a page whose single menu item opens a sheet showing the result of an OAuth 2 redirect.
' The sheet reads the query parameters once, in its constructor. It then shows a copyable code and
' state pair, the returned error, or a notice that parameters are missing.
Imports QuabeTor.Server.Ui

Namespace Services.TextOutput.Ui

  Friend NotInheritable Class ServicePage
    Inherits Page

    Friend Sub New()

      MyBase.New("Mail & Deploy")

    End Sub

    Friend Overrides Sub Initialize()

      MyBase.Initialize()

      With Menu
        .Categories.Add(New MainMenu.MainMenuCategory("[@TextOutputService.Ui.ServicePage.MainMenu.Category.Authentication@]"))
        .Categories.Last.Items.Add(New MainMenu.MainMenuItem("MainMenu_OAuth2Redirect", Symbol.Authorization, "[@TextOutputService.Ui.ServicePage.MainMenu.Category.Authentication.Item.Code@]"))
      End With

      ' Select menu item "OAuth 2"
      Menu.GetItemByKey("MainMenu_OAuth2Redirect").IsSelected = True

    End Sub

    Protected Overrides Function GetSheetByMenuKey(pKey As String) As PageSheet

      Select Case pKey

        Case "MainMenu_OAuth2Redirect"
          Return New OAuth2RedirectSheet

      End Select

      Return Nothing

    End Function

  End Class

  Friend Class OAuth2RedirectSheet
    Inherits PageSheet

    ''' <summary>
    ''' Returns an empty string both when the parameter is absent and when its value is null or
    ''' empty, so callers only compare against String.Empty.
    ''' </summary>
    Private Function GetParameterFromUrl(pParameterName As String) As String

      Dim lParameter As String = String.Empty

      If ServiceRequestContext.Parameters.ContainsKey(pParameterName) Then
        lParameter = ServiceRequestContext.Parameters(pParameterName)
        If String.IsNullOrEmpty(lParameter) Then lParameter = String.Empty
      End If

      Return lParameter

    End Function

    Friend Sub New()

      MyBase.New(Symbol.Authorization, "[@TextOutputService.Ui.OAuth2RedirectSheet.Title@]")

      Dim lCode As String = String.Empty
      Dim lState As String = String.Empty

      Dim lError As String = String.Empty
      Dim lErrorDescription As String = String.Empty

      With Pages.AddItem(New Sheet.SheetPage("[@TextOutputService.Ui.OAuth2RedirectSheet.OverviewPage.Title@]")).Components

        lCode = GetParameterFromUrl("code")
        lState = GetParameterFromUrl("state")

        ' Both values are required; for example, code=abc and state=xyz produce the read-only text
        ' code=abc&state=xyz.
        If lCode <> String.Empty And lState <> String.Empty Then
          .Add(New Label("[@TextOutputService.Ui.OAuth2RedirectSheet.OverviewPage.CopyAndPasteInstruction@]"))
          .Add(New TextField("[@TextOutputService.Ui.OAuth2RedirectSheet.OverviewPage.CopyAndPasteValue@]"))
          CType(.Last, TextField).Text = String.Format("code={0}&state={1}", lCode, lState)
          CType(.Last, TextField).IsReadOnly = True
        Else

          ' Error details are read only when the code or the state is missing.
          lError = GetParameterFromUrl("error")
          lErrorDescription = GetParameterFromUrl("error_description")

          If lError <> String.Empty Then
            If lErrorDescription <> String.Empty Then
              ' For example, error=access_denied with the description "User cancelled" becomes
              ' "access_denied - User cancelled", which is HTML-encoded before display.
              lError = String.Format("{0} - {1}", lError, lErrorDescription)
            End If
            .Add(New Label(System.Net.WebUtility.HtmlEncode(lError)))
          Else
            .Add(New Label("[@TextOutputService.Ui.OAuth2RedirectSheet.OverviewPage.RequiredParametersMissing@]"))
          End If
        End If

      End With

      ' Only one page is added, so First is the overview page built above.
      Pages.First.VerticalScrollingType = ControlScrollingType.Always
      SelectedPage = Pages.First

    End Sub

  End Class

End Namespace
