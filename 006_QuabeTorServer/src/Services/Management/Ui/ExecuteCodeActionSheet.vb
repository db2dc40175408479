' Edits an ExecuteCodeAction through a one-page sheet with a single expression field. The action's
' Code is copied into the field on load and copied back unchanged on write. Both steps run after
' the base class has handled its shared part.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class ExecuteCodeActionSheet
    Inherits ActionSheet(Of ExecuteCodeAction)

    Friend Sub New(pExecuteCodeAction As ExecuteCodeAction)
      MyBase.New(Symbol.Expression, pExecuteCodeAction)

      ' The code field is created by its initializer after MyBase.New returns, so it exists before
      ' this call.
      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Private ReadOnly Property GeneralPage_CodeField As New ExpressionField("[@ManagementService.Ui.ExecuteCodeActionSheet.GeneralPage.CodeField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' The chain adds the page and then a group, and casts the returned component to Group so the
      ' code field can be placed inside it.
      Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ExecuteCodeActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components.Add(GeneralPage_CodeField)

      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      GeneralPage_CodeField.Expression = Entity.Code
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' The expression text is stored as it is, without being evaluated here.
      Entity.Code = GeneralPage_CodeField.Expression
    End Sub
  End Class
End Namespace
