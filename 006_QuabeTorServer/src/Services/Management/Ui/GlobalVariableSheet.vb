' Edits one global variable on a single page with a name text field and a multiline expression
' field. The sheet passes the entity and the variable symbol to the base EntitySheet. The
' overridden hooks build the page, copy Name and Value into the two fields, and copy them back
' onto Entity in the same pairing.
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class GlobalVariableSheet
    Inherits EntitySheet(Of Entities.GlobalVariable)

#Region "Constructors"

    Friend Sub New(pGlobalVariable As Entities.GlobalVariable)
      MyBase.New(Symbol.Variable, pGlobalVariable)

      ' Visual Basic runs the property initializers below after MyBase.New and before this line,
      ' so both fields already exist when Initialize runs.
      Initialize()
    End Sub

    Friend Sub New()
      ' The parameterless form passes Nothing as the entity, so it runs through the same
      ' Initialize path as the main constructor.
      Me.New(Nothing)
    End Sub

#End Region

#Region "UI"

#Region "General Page"

#Region "Variables"

    ''' <summary>
    ''' Each sheet instance creates its own field once. The bracketed title uses the same key format
    ''' that LanguageDictionary.Localize is given elsewhere.
    ''' </summary>
    Private ReadOnly Property GeneralPage_NameField() As TextField = New TextField("[@ManagementService.Ui.GlobalVariableSheet.GeneralPage.NameField.Title@]")
    Private ReadOnly Property GeneralPage_ValueField() As ExpressionField = New ExpressionField("[@ManagementService.Ui.GlobalVariableSheet.GeneralPage.ValueField.Title@]", ExpressionField.ExpressionType.GlobalVariable)

#End Region

#Region "Methods"

    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim qPage As Sheet.SheetPage

      '#Page-General
      qPage = Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.GlobalVariableSheet.GeneralPage.Title@]"))

      With qPage.Components.AddItem(New Group).CastAs(Of Group)().Components
        .Add(GeneralPage_NameField)
        ' The value field is configured before it is added to the group, so it starts multiline
        ' and at full percentage height.
        With GeneralPage_ValueField
          .Multiline = True
          .Height = ComponentLength.FromPercentage(100)
        End With
        .Add(GeneralPage_ValueField)
      End With

    End Sub

#End Region

#End Region

#Region "Window"

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(650)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(320)
    End Function

#End Region

#Region "Overrides"

    Protected Overrides Sub LoadEntityIntoUserInterface()
      ' Name pairs with the text field and Value with the expression field, mirroring
      ' WriteEntityFromUserInterface.
      GeneralPage_NameField.Text = Entity.Name
      GeneralPage_ValueField.Expression = Entity.Value
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      Entity.Name = GeneralPage_NameField.Text
      Entity.Value = GeneralPage_ValueField.Expression
    End Sub

#End Region

#End Region

  End Class

End Namespace
