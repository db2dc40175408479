Namespace Services.Management.Ui

  ''' <summary>
  ''' User interface used to edit activate culture action.
  ''' </summary>
  Friend Class ActivateCultureActionSheet : Inherits ActionSheet(Of Persistency.Entities.ActivateCultureAction)

#Region "Constructors"

    ''' <summary>
    ''' Creates a new user interface component.
    ''' </summary>
    ''' <param name="pActivateCultureAction">Activate culture action.</param>
    Friend Sub New(ByVal pActivateCultureAction As Persistency.Entities.ActivateCultureAction)

      ' Initialize is called only after the base constructor has received the symbol and the
      ' action, so the setup it runs can rely on that state.
      MyBase.New(QuabeTor.Server.Ui.Symbol.Culture, pActivateCultureAction)

      Initialize()

    End Sub

    ''' <summary>
    ''' Creates a new user interface component.
    ''' </summary>
    Friend Sub New()
      ' Passes Nothing as the action, so any handling of a missing action is left to the base
      ' sheet.
      Me.New(Nothing)
    End Sub

#End Region 'Constructors

#Region "Methods"

    ''' <summary>
    ''' Initializes the user interface.
    ''' </summary>
    Protected Overrides Sub InitializeUi()

      MyBase.InitializeUi()

      ' AddItem returns the item it added, which lets one chain build the page, its single group
      ' and the culture name field.
      Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.ActivateCultureActionSheet.GeneralPage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components.Add(GeneralPage_CultureNameField)

      ' The appearance page is added after the general page, so it comes second in page order.
      InitializeAppearancePage()
    End Sub

    ''' <summary>
    ''' Gets the window width.
    ''' </summary>
    ''' <returns>
    ''' The window width.
    ''' </returns>
    Friend Overrides Function GetWindowWidth() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(600)
    End Function

    ''' <summary>
    ''' Gets the window height.
    ''' </summary>
    ''' <returns>
    ''' The window height.
    ''' </returns>
    Friend Overrides Function GetWindowHeight() As QuabeTor.Server.Ui.ComponentLength
      Return QuabeTor.Server.Ui.ComponentLength.FromAbsolute(280)
    End Function

#Region "Entity"

    ''' <summary>
    ''' Loads the entity data into the user interface.
    ''' </summary>
    Protected Overrides Sub LoadEntityIntoUserInterface()

      MyBase.LoadEntityIntoUserInterface()

      ' The culture name is held as an expression and written back from the same property, so it
      ' round-trips without conversion.
      GeneralPage_CultureNameField.Expression = Entity.CultureName

    End Sub

    ''' <summary>
    ''' Writes the entity data from the user interface.
    ''' </summary>
    Protected Overrides Sub WriteEntityFromUserInterface()

      MyBase.WriteEntityFromUserInterface()

      Entity.CultureName = GeneralPage_CultureNameField.Expression

    End Sub

#End Region 'Entity

#End Region 'Methods

#Region "Properties"

#Region "GeneralPage"

    Private ReadOnly Property GeneralPage_CultureNameField As QuabeTor.Server.Ui.ExpressionField = New QuabeTor.Server.Ui.ExpressionField("[@ManagementService.Ui.ActivateCultureActionSheet.GeneralPage.CultureNameField.Title@]", QuabeTor.Server.Ui.ExpressionField.ExpressionType.DefaultDynamic)

#End Region 'GeneralPage

#End Region 'Properties

  End Class

End Namespace
