' Edits an action entity that pairs a datasource variable with a value expression of the dynamic
' kind. ActionSheet drives the cycle: InitializeUi places both fields on a general page followed
' by the shared appearance page, and the load and write overrides copy the two properties after
' the base class has handled its own.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui

  Friend Class SetDatasourceVariableActionSheet
    Inherits ActionSheet(Of SetDatasourceVariableAction)

    Private WithEvents GeneralPage_DatasourceVariableField As DatasourceVariableField = New DatasourceVariableField("[@ManagementService.Ui.SetDatasourceVariableActionSheet.GeneralPage.VariableField.Title@]")
    Private WithEvents GeneralPage_ValueField As ExpressionField = New ExpressionField("[@ManagementService.Ui.SetDatasourceVariableActionSheet.GeneralPage.ValueField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

    Friend Sub New(pSetDatasourceVariableAction As SetDatasourceVariableAction)
      MyBase.New(Symbol.Variable, pSetDatasourceVariableAction)

      Me.Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      With Me.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.SetDatasourceVariableActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group).Components
        .Add(Me.GeneralPage_DatasourceVariableField)
        .Add(Me.GeneralPage_ValueField)
      End With

      Me.InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(600)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' The entity's reference is assigned directly to the field here, and the write path converts
      ' it back, so both directions carry the same DatasourceVariableReference type.
      Me.GeneralPage_DatasourceVariableField.Value = Me.Entity.DatasourceVariable
      Me.GeneralPage_ValueField.Expression = Me.Entity.Value
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' The field's Value is converted with CType to DatasourceVariableReference before it is
      ' stored on the entity.
      Me.Entity.DatasourceVariable = CType(Me.GeneralPage_DatasourceVariableField.Value, DatasourceVariableReference)
      Me.Entity.Value = Me.GeneralPage_ValueField.Expression
    End Sub

  End Class

End Namespace
