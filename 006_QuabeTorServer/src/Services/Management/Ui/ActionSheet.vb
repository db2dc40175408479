' Provides the shared editing sheet for actions. It adds an "Appearance" page in which two
' checkboxes switch a colour field and a caption field on and off. It also copies the four
' appearance values between the entity and those fields in both directions. Derived sheets call
' InitializeAppearancePage while building their pages and reach the load and write overrides
' through MyBase, so appearance values travel with their own. Closing the window also clears two
' session entries.
Namespace Services.Management.Ui
  Friend MustInherit Class ActionSheet(Of T As Persistency.Entities.Action)
    Inherits QuabeTor.Server.Ui.EntitySheet(Of T)

#Region "Properties"

#Region "Page ""Appearance"""

    ''' <summary>
    ''' The four fields are built once per sheet instance, so the page, the handlers and the load
    ''' and write methods all work on the same objects.
    ''' </summary>
    Private ReadOnly Property AppearancePage_HasCustomColor As QuabeTor.Server.Ui.CheckboxField = New QuabeTor.Server.Ui.CheckboxField("[@ManagementService.Ui.ActionSheet.AppearancePage.HasCustomColorField.Title@]")
    Private ReadOnly Property AppearancePage_CustomColor As QuabeTor.Server.Ui.ColorField = New QuabeTor.Server.Ui.ColorField("[@ManagementService.Ui.ActionSheet.AppearancePage.CustomColorField.Title@]")
    Private ReadOnly Property AppearancePage_HasCustomCaption As QuabeTor.Server.Ui.CheckboxField = New QuabeTor.Server.Ui.CheckboxField("[@ManagementService.Ui.ActionSheet.AppearancePage.HasCustomCaptionField.Title@]")
    Private ReadOnly Property AppearancePage_CustomCaption As QuabeTor.Server.Ui.TextField = New QuabeTor.Server.Ui.TextField("[@ManagementService.Ui.ActionSheet.AppearancePage.CustomCaptionField.Title@]")

#End Region

#End Region

#Region "Constructors"

    Friend Sub New(pSymbol As QuabeTor.Server.Ui.Symbol, pAction As T)
      MyBase.New(pSymbol, pAction)
    End Sub

#End Region

#Region "Methods"

    Protected Sub InitializeAppearancePage()

      ' The chain adds a new page, puts a single Group on it and takes that group's component
      ' collection; the fields then appear in the order they are added below.
      Dim lComponentCollection As QuabeTor.Server.Ui.ComponentCollection(Of QuabeTor.Server.Ui.Component) = Pages.AddItem(New QuabeTor.Server.Ui.Sheet.SheetPage("[@ManagementService.Ui.ActionSheet.AppearancePage.Title@]")).Components.AddItem(New QuabeTor.Server.Ui.Group).CastAs(Of QuabeTor.Server.Ui.Group).Components

      lComponentCollection.Add(AppearancePage_HasCustomColor)
      ' Each change of the checkbox copies its Checked state into the colour field's Enabled
      ' state, so the colour can be edited only while the box is ticked.
      AddHandler AppearancePage_HasCustomColor.CheckedChanged, Sub() AppearancePage_CustomColor.Enabled = AppearancePage_HasCustomColor.Checked
      ' The colour field starts disabled and is enabled once CheckedChanged reports a ticked box.
      AppearancePage_CustomColor.Enabled = False
      lComponentCollection.Add(AppearancePage_CustomColor)

      lComponentCollection.Add(AppearancePage_HasCustomCaption)
      AddHandler AppearancePage_HasCustomCaption.CheckedChanged, Sub() AppearancePage_CustomCaption.Enabled = AppearancePage_HasCustomCaption.Checked
      AppearancePage_CustomCaption.Enabled = False
      lComponentCollection.Add(AppearancePage_CustomCaption)

    End Sub

    Friend Overrides Sub OnWindowClose()
      MyBase.OnWindowClose()
      ' Runs after the base close logic; both session entries are set to Nothing so later requests
      ' in this session do not find them.
      UiServiceRequestContext.Session("ActionHierarchy") = Nothing
      UiServiceRequestContext.Session("ParentAction") = Nothing
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      ' Page "Appearance"
      AppearancePage_HasCustomColor.Checked = Entity.HasCustomColor
      ' The stored colour and caption are loaded whether or not their flags are set, so the
      ' disabled fields still show the saved values.
      AppearancePage_CustomColor.Color = Entity.CustomColor
      AppearancePage_HasCustomCaption.Checked = Entity.HasCustomCaption
      AppearancePage_CustomCaption.Text = Entity.CustomCaption
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      ' Page "Appearance"
      Entity.HasCustomColor = AppearancePage_HasCustomColor.Checked
      ' Colour and caption are written back regardless of the checkboxes, so a value typed before
      ' unticking is still saved next to a False flag.
      Entity.CustomColor = AppearancePage_CustomColor.Color
      Entity.HasCustomCaption = AppearancePage_HasCustomCaption.Checked
      Entity.CustomCaption = AppearancePage_CustomCaption.Text
    End Sub

#End Region

  End Class
End Namespace
