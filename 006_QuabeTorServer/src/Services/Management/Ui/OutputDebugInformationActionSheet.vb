' Edits an OutputDebugInformationAction. A general page holds one expression field for the debug
' information, and the shared appearance page comes after it. Every load and write override calls
' ActionSheet's version first, then handles the DebugInformation property.
Imports QuabeTor.Server.Ui
Imports QuabeTor.Server.Persistency.Entities

Namespace Services.Management.Ui

  Friend Class OutputDebugInformationActionSheet
    Inherits ActionSheet(Of OutputDebugInformationAction)

    Private _GeneralPage_DebugInformationField As ExpressionField = New ExpressionField("[@ManagementService.Ui.OutputDebugInformationActionSheet.GeneralPage.DebugInformationField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly Property GeneralPage_DebugInformationField As ExpressionField
      Get
        Return _GeneralPage_DebugInformationField
      End Get
    End Property



    Friend Sub New(pOutputDebugInformationAction As OutputDebugInformationAction)
      ' Symbol.Bug is the icon passed to ActionSheet together with the action entity.
      MyBase.New(Symbol.Bug, pOutputDebugInformationAction)

      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralPage As SheetPage = Pages.AddItem(New SheetPage("[@ManagementService.Ui.OutputDebugInformationActionSheet.GeneralPage.Title@]"))

      Dim lDummyGroup As Group = lGeneralPage.Components.AddItem(New Group()).CastAs(Of Group)()

      lDummyGroup.Components.Add(GeneralPage_DebugInformationField)

      ' Called after the general page is added, so the appearance page comes second.
      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      ' The base call comes first so ActionSheet can copy its shared action properties before this
      ' sheet sets its own field.
      MyBase.LoadEntityIntoUserInterface()

      GeneralPage_DebugInformationField.Expression = Entity.DebugInformation
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      Entity.DebugInformation = GeneralPage_DebugInformationField.Expression
    End Sub
  End Class

End Namespace
