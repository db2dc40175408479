' Edit sheet for an action that writes text to a file, with a general page holding the write mode
' and encoding plus the file path and content given as expressions. Each override calls its base
' first, so the shared action fields are handled too. LoadSupportingData fills the two drop-downs,
' LoadEntityIntoUserInterface then selects the entity's values by tag, and
' WriteEntityFromUserInterface reads them back with defaults.
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Ui

Namespace Services.Management.Ui
  Friend Class WriteTextFileActionSheet : Inherits ActionSheet(Of WriteTextFileAction)
    Friend Sub New(pWriteTextFileAction As WriteTextFileAction)
      MyBase.New(Symbol.TextFile, pWriteTextFileAction)

      ' The field initializers have already run here, so all four fields exist before
      ' initialization builds the pages.
      Initialize()
    End Sub

    Friend Sub New()
      Me.New(Nothing)
    End Sub

#Region "General Page"
    Private ReadOnly _GeneralPage_ModeField As New DropDownField("[@ManagementService.Ui.WriteTextFileActionSheet.GeneralPage.ModeField.Title@]")
    Private ReadOnly _GeneralPage_FilePathField As New ExpressionField("[@ManagementService.Ui.WriteTextFileActionSheet.GeneralPage.FilePathField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)
    Private ReadOnly _GeneralPage_EncodingField As New DropDownField("[@ManagementService.Ui.WriteTextFileActionSheet.GeneralPage.EncodingField.Title@]")
    Private ReadOnly _GeneralPage_ContentField As New ExpressionField("[@ManagementService.Ui.WriteTextFileActionSheet.GeneralPage.ContentField.Title@]", ExpressionField.ExpressionType.DefaultDynamic)

    Private ReadOnly Property GeneralPage_ModeField As DropDownField
      Get
        Return _GeneralPage_ModeField
      End Get
    End Property

    Private ReadOnly Property GeneralPage_FilePathField As ExpressionField
      Get
        Return _GeneralPage_FilePathField
      End Get
    End Property

    Private ReadOnly Property GeneralPage_EncodingField As DropDownField
      Get
        Return _GeneralPage_EncodingField
      End Get
    End Property

    Private ReadOnly Property GeneralPage_ContentField As ExpressionField
      Get
        Return _GeneralPage_ContentField
      End Get
    End Property

#End Region

    Protected Overrides Sub InitializeUi()
      Dim lGroupComponents As ComponentCollection(Of Component)

      MyBase.InitializeUi()

      ' General page
      With Pages.AddItem(New Sheet.SheetPage("[@ManagementService.Ui.WriteTextFileActionSheet.GeneralPage.Title@]")).Components.AddItem(New Group).CastAs(Of Group)
        lGroupComponents = .Components

        lGroupComponents.Add(GeneralPage_ModeField)
        lGroupComponents.Add(GeneralPage_FilePathField)
        lGroupComponents.Add(GeneralPage_EncodingField)
        ' The content editor is multiline and set to the group's full height, below the other
        ' three fields.
        With GeneralPage_ContentField
          .Multiline = True
          .Height = ComponentLength.FromPercentage(100)
        End With
        lGroupComponents.Add(GeneralPage_ContentField)
      End With

      InitializeAppearancePage()
    End Sub

    Friend Overrides Function GetWindowWidth() As ComponentLength
      Return ComponentLength.FromAbsolute(650)
    End Function

    Friend Overrides Function GetWindowHeight() As ComponentLength
      ' At 390 high the window is taller than the two-field directory sheets, giving the multiline
      ' content field room.
      Return ComponentLength.FromAbsolute(390)
    End Function

    Protected Overrides Sub LoadSupportingData()
      MyBase.LoadSupportingData()

      ' The drop-down items are tagged with enum values and encodings, which is what
      ' SelectItemByTag and GetSelectedTag match against.
      GeneralPage_ModeField.PopulateEnumValues(Of WriteTextFileAction.WriteMode)()
      GeneralPage_EncodingField.PopulateCharacterEncodings()
    End Sub

    Protected Overrides Sub LoadEntityIntoUserInterface()
      MyBase.LoadEntityIntoUserInterface()

      ' Selecting by tag relies on the items that LoadSupportingData added to the drop-downs.
      GeneralPage_ModeField.SelectItemByTag(Entity.Mode)
      GeneralPage_FilePathField.Expression = Entity.FilePath
      GeneralPage_EncodingField.SelectItemByTag(Entity.Encoding)
      GeneralPage_ContentField.Expression = Entity.Content
    End Sub

    Protected Overrides Sub WriteEntityFromUserInterface()
      MyBase.WriteEntityFromUserInterface()

      ' With no selection, the mode falls back to OverwriteFile and the encoding to Nothing.
      Entity.Mode = GeneralPage_ModeField.GetSelectedTag(Of WriteTextFileAction.WriteMode)(WriteTextFileAction.WriteMode.OverwriteFile)
      Entity.FilePath = GeneralPage_FilePathField.Expression
      Entity.Encoding = GeneralPage_EncodingField.GetSelectedTag(Of System.Text.Encoding)(Nothing)
      Entity.Content = GeneralPage_ContentField.Expression
    End Sub
  End Class
End Namespace
