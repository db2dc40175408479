' Edits a single parameter value: a drop-down that picks one parameter by name and a list of value
' expressions. The caller supplies the parameters that may be chosen. LoadSupportingData fills the
' drop-down with them in name order. The entity then stores only the chosen parameter's name and
' its expressions. Matching between the entity and the drop-down is done by that name string.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui
Namespace Services.Management.Ui
  Friend Class ParameterValueSheet : Inherits EntitySheet(Of ParameterValue)
#Region "Control Definitions"
    Private ReadOnly Property GeneralPage_ParameterField As New DropDownField("[@ManagementService.Ui.ParameterValueSheet.GeneralPage.ParameterField.Title@]")
    Private ReadOnly Property GeneralPage_ValuesField As New ExpressionsField("[@ManagementService.Ui.ParameterValueSheet.GeneralPage.ValuesField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
#End Region

#Region "Properties"
    ''' <summary>
    ''' Defaults to an empty array so the sheet has a list to enumerate even before the constructor
    ''' replaces it.
    ''' </summary>
    Private ReadOnly Property AvailableParameters As IEnumerable(Of Parameter) = New Parameter() {}
#End Region

#Region "Constructors"
    Friend Sub New(pParameterValue As ParameterValue, pAvailableParameters As IEnumerable(Of Parameter))
      MyBase.New(Symbol.Parameter, pParameterValue)

      ' Set before Initialize() is called.
      Me.AvailableParameters = pAvailableParameters

      Initialize() 'NOTE: Needs to be called inside the constructor of the real class (otherwise, the constructor of a possible derived class would be called only after the initialization has been finished)
    End Sub

    Friend Sub New(pAvailableParameters As IEnumerable(Of Parameter))
      Me.New(Nothing, pAvailableParameters)
    End Sub
#End Region

#Region "User Interface Construction"
    Protected Overrides Sub InitializeUi()
      MyBase.InitializeUi()

      Dim lGeneralPage As ComponentCollection(Of Component) = MyBase.Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.ParameterValueSheet.GeneralPage.Title@]")).Components.AddItem(New Group()).CastAs(Of Group)().Components
      lGeneralPage.Add(Me.GeneralPage_ParameterField)
      lGeneralPage.Add(Me.GeneralPage_ValuesField)
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(650.0R)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      Return ComponentLength.FromAbsolute(320.0R)
    End Function
#End Region

#Region "Data Loading/Writing"
    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      ' The Select is an identity projection, so only the OrderBy affects the result. Parameters
      ' are listed alphabetically by name.
      For Each lParameter As Parameter In Me.AvailableParameters.Select(Function(qParameter As Parameter) qParameter).OrderBy(Function(qParameter As Parameter) qParameter.Name)
        ' Both value and display text are the parameter name; the Parameter object itself is kept
        ' as the item's tag.
        Me.GeneralPage_ParameterField.Items.Add(New DropDownInput.DropDownItem(lParameter.Name, lParameter.Name, lParameter))
      Next
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      ' The selection is found by comparing the stored ParameterName with each item's value, which
      ' is the parameter name.
      Me.GeneralPage_ParameterField.SelectItemByValue(MyBase.Entity.ParameterName)
      Me.GeneralPage_ValuesField.Expressions = MyBase.Entity.Values.ToArray()
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' With nothing selected, an empty string is stored rather than Nothing.
      If Me.GeneralPage_ParameterField.SelectedItem IsNot Nothing Then
        MyBase.Entity.ParameterName = Me.GeneralPage_ParameterField.GetSelectedTag(Of Parameter)().Name
      Else
        MyBase.Entity.ParameterName = String.Empty
      End If
      ' Replaces the entity's whole value list with the field's current expressions instead of
      ' merging them.
      MyBase.Entity.Values.ReplaceAll(Me.GeneralPage_ValuesField.Expressions)
    End Sub
#End Region

  End Class
End Namespace
