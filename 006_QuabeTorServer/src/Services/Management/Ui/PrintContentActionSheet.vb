' Edits a PrintContentAction entity in a sheet shown with a printer symbol, covering the content
' to print, the printer name, an optional custom paper source and the page range. Each override
' first calls the ActionSheet base version and then handles this sheet's own fields. InitializeUi
' builds one page of fields and wires handlers that enable dependent fields, and
' LoadSupportingData fills the range drop-down with enum values. LoadEntityIntoUserInterface
' copies entity values into the fields, and WriteEntityFromUserInterface copies them back,
' clearing the values of options that are switched off.
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
Friend Class PrintContentActionSheet
  Inherits ActionSheet(Of Persistency.Entities.PrintContentAction)

#Region "Construction"
  Friend Sub New(pPrintContentAction As Persistency.Entities.PrintContentAction)
    MyBase.New(Symbol.Printer, pPrintContentAction)

    Initialize()
  End Sub

  ''' <summary>
  ''' This constructor calls the main constructor with Nothing as the action.
  ''' </summary>
  Friend Sub New()
    Me.New(Nothing)
  End Sub
#End Region

#Region "User Interface"

#Region "General"

#Region "Components"

#Region "General"
  ''' <summary>
  ''' The current action hierarchy and parent action are read from ManagementServiceContext once,
  ''' when the sheet is constructed, not each time the editor is shown.
  ''' </summary>
  Private ReadOnly Property GeneralPage_ContentReferenceEditor As New ContentReferenceEditor(ManagementServiceContext.GetCurrentActionHierarchy, ManagementServiceContext.GetCurrentParentAction)
  Private ReadOnly Property GeneralPage_PrinterNameField As New ExpressionField("[@ManagementService.Ui.PrintContentActionSheet.GeneralPage.PrinterNameField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
  Private ReadOnly Property GeneralPage_UseCustomPaperSourceField As New CheckboxField("[@ManagementService.Ui.PrintContentActionSheet.GeneralPage.UseCustomPaperSourceField.Title@]")
  Private ReadOnly Property GeneralPage_CustomPaperSourceNameField As New ExpressionField("[@ManagementService.Ui.PrintContentActionSheet.GeneralPage.CustomPaperSourceNameField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
  Private ReadOnly Property GeneralPage_RangeTypeField As New DropDownField("[@ManagementService.Ui.PrintContentActionSheet.GeneralPage.RangeTypeField.Title@]")
  Private ReadOnly Property GeneralPage_FromPageNumberField As New ExpressionField("[@ManagementService.Ui.PrintContentActionSheet.GeneralPage.FromPageNumberField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
  Private ReadOnly Property GeneralPage_ToPageNumberField As New ExpressionField("[@ManagementService.Ui.PrintContentActionSheet.GeneralPage.ToPageNumberField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
#End Region

#End Region

#End Region

#End Region

#Region "Overrides"

#Region "User Interface Generation"
  Protected Overrides Sub InitializeUi()
    Call MyBase.InitializeUi()

    ' AddItem returns the item it adds, so one chain creates the page, adds a Group to it and then
    ' works on that group's component list.
    With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.UploadContentToFtpActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)().Components
      With GeneralPage_ContentReferenceEditor
        .Width = ComponentLength.FromPercentage(100)
        ' This limits the editor to external files and report documents as printable content.
        .AvailableContentTypes = {Persistency.Entities.ContentReference.ContentReferenceContentType.ExternalFile, Persistency.Entities.ContentReference.ContentReferenceContentType.ReportDocument}
      End With
      .Add(GeneralPage_ContentReferenceEditor)
      .Add(GeneralPage_PrinterNameField)
      .Add(GeneralPage_UseCustomPaperSourceField)
      ' The paper source name can only be edited while the checkbox is ticked.
      AddHandler GeneralPage_UseCustomPaperSourceField.CheckedChanged,
        Sub()
          GeneralPage_CustomPaperSourceNameField.Enabled = GeneralPage_UseCustomPaperSourceField.Checked
        End Sub
      ' The name field starts disabled, and only the CheckedChanged handler enables it later.
      GeneralPage_CustomPaperSourceNameField.Enabled = False
      .Add(GeneralPage_CustomPaperSourceNameField)
      .Add(GeneralPage_RangeTypeField)
      AddHandler GeneralPage_RangeTypeField.SelectionChanged,
        Sub()
          ' If nothing is selected, AllPages is used. Any range type other than the two handled
          ' cases leaves the page fields as they were.
          Select Case GeneralPage_RangeTypeField.GetSelectedTag(Printing.PrintRangeType.AllPages)
            Case Printing.PrintRangeType.AllPages
              GeneralPage_FromPageNumberField.Enabled = False
              GeneralPage_ToPageNumberField.Enabled = False

            Case Printing.PrintRangeType.PageRange
              GeneralPage_FromPageNumberField.Enabled = True
              GeneralPage_ToPageNumberField.Enabled = True
          End Select
        End Sub
      ' The page number fields start disabled, which matches the AllPages default, until a range
      ' selection enables them.
      GeneralPage_FromPageNumberField.Enabled = False
      .Add(GeneralPage_FromPageNumberField)
      GeneralPage_ToPageNumberField.Enabled = False
      .Add(GeneralPage_ToPageNumberField)
    End With

    Call InitializeAppearancePage()
  End Sub

  Friend Overrides Function GetWindowWidth() As ComponentLength
    ' The sheet has a fixed size of 600 by 425, not a percentage of its container.
    Return ComponentLength.FromAbsolute(600)
  End Function

  Friend Overrides Function GetWindowHeight() As ComponentLength
    Return ComponentLength.FromAbsolute(425)
  End Function
#End Region
#Region "Supporting Data Load"
  Protected Overrides Sub LoadSupportingData()
    Call MyBase.LoadSupportingData()

    ' The drop-down gets one item per PrintRangeType value, and SelectItemByTag on load can only
    ' select an item added here.
    Call GeneralPage_RangeTypeField.PopulateEnumValues(Of Printing.PrintRangeType)()
  End Sub
#End Region
#Region "Load Entity"
  Protected Overrides Sub LoadEntityIntoUserInterface()
    Call MyBase.LoadEntityIntoUserInterface()

    GeneralPage_ContentReferenceEditor.Entity = Entity.ContentReference
    GeneralPage_PrinterNameField.Expression = Entity.PrinterName
    GeneralPage_UseCustomPaperSourceField.Checked = Entity.UseCustomPaperSource
    GeneralPage_CustomPaperSourceNameField.Expression = Entity.CustomPaperSourceName
    GeneralPage_RangeTypeField.SelectItemByTag(Entity.RangeType)
    GeneralPage_FromPageNumberField.Expression = Entity.FromPageNumber
    GeneralPage_ToPageNumberField.Expression = Entity.ToPageNumber
  End Sub
#End Region
#Region "Store Entity"
  Protected Overrides Sub WriteEntityFromUserInterface()
    Call MyBase.WriteEntityFromUserInterface()

    Entity.ContentReference = GeneralPage_ContentReferenceEditor.GetEntity
    Entity.PrinterName = GeneralPage_PrinterNameField.Expression
    Entity.UseCustomPaperSource = GeneralPage_UseCustomPaperSourceField.Checked
    ' When the checkbox is cleared, the name is stored as Nothing, so text left in the disabled
    ' field is not saved.
    If (Entity.UseCustomPaperSource = True) Then
      Entity.CustomPaperSourceName = GeneralPage_CustomPaperSourceNameField.Expression
    Else
      Entity.CustomPaperSourceName = Nothing
    End If
    Entity.RangeType = GeneralPage_RangeTypeField.GetSelectedTag(Printing.PrintRangeType.AllPages)
    ' For example, choosing PageRange with 2 and 5 stores both expressions, and switching back to
    ' AllPages clears both to Nothing. Any other range type keeps the page numbers already on the
    ' entity.
    Select Case Entity.RangeType
      Case Printing.PrintRangeType.AllPages
        Entity.FromPageNumber = Nothing
        Entity.ToPageNumber = Nothing

      Case Printing.PrintRangeType.PageRange
        Entity.FromPageNumber = GeneralPage_FromPageNumberField.Expression
        Entity.ToPageNumber = GeneralPage_ToPageNumberField.Expression
    End Select
  End Sub
#End Region

#End Region

End Class
End Namespace
