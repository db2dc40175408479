' Provides the editing sheet for an action that sets a named local variable. It adds a "General"
' page with a name text field and a value expression field, then the shared appearance page, in a
' fixed 650 by 280 window. Loading and writing first run the base appearance handling, then copy
' Name and Value.
Namespace Services.Management.Ui
  Friend Class SetLocalVariableActionSheet
    Inherits ActionSheet(Of Persistency.Entities.SetLocalVariableAction)

#Region "Properties"

#Region "Page ""General"""

    Private ReadOnly Property GeneralPage_NameField As QuabeTor.Server.Ui.TextField = New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.SetLocalVariableActionSheet.GeneralPage.NameField.Title@]")
    ''' <summary>
    ''' The value field is created with the DefaultDynamic expression type.
    ''' </summary>
    Private ReadOnly Property GeneralPage_ValueField As QuabeTor.Server.Ui.ExpressionField = New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.SetLocalVariableActionSheet.GeneralPage.ValueField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)

#End Region

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Passes the Variable symbol to the base, then calls Initialize once the base constructor has
    ''' run.
    ''' </summary>
    Friend Sub New(pSetLocalVariableAction As Persistency.Entities.SetLocalVariableAction)
      MyBase.New(QuabeTor.Server.Ui.Symbol.Variable, pSetLocalVariableAction)
      Initialize()
    End Sub

    ''' <summary>
    ''' Delegates with Nothing, so a sheet made this way starts without an entity.
    ''' </summary>
    Friend Sub New()
      Me.New(Nothing)
    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      ' Pages appear in the order added: the base pages first, then General, then Appearance
      ' through the call below.
      With Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.SetLocalVariableActionSheet.GeneralPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components
        .Add(GeneralPage_NameField)
        .Add(GeneralPage_ValueField)
      End With

      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      ' Both window dimensions are absolute, fixed values rather than relative ones.
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(650)
    End Function

    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(280)
    End Function

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' Page "General"
      GeneralPage_NameField.Text = Entity.Name
      ' The expression is taken straight from the entity's Value and is written back unchanged on
      ' save.
      GeneralPage_ValueField.Expression = Entity.Value

    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' Page "General"
      Entity.Name = GeneralPage_NameField.Text
      Entity.Value = GeneralPage_ValueField.Expression

    End Sub

#End Region

  End Class
End Namespace
