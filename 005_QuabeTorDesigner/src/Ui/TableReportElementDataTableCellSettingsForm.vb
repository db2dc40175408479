' Shows a dialog that edits one cell-settings entity of a data table: its name, the selector that
' decides which cells it applies to, an optional fixed cell value and, when styling is allowed,
' how a style is applied. The constructors store the entity and the styling flag before Initialize
' runs, because Initialize sizes the form from AllowStyling and the layout reads the entity.
' Initialize sets the size, localized captions and column-number ranges, then hands off to the
' base Initialize. PerformLayouting places every group and field at DPI-scaled positions and, for
' an entity whose selector is Fallback, collapses the dialog to the content and styling groups.
' LoadEntityStructure copies the entity into the fields, and the two selection handlers call
' UpdateUi, which enables only the fields that the chosen selector and style mode use. The custom
' style is kept in the Tag of the edit button rather than in a field, and the style dialog reads
' and updates it there.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime

Namespace Ui
''' <summary>
''' Represents an entity form to edit the settings of a data table cell in a text document.
''' </summary>
Friend Class TableReportElementDataTableCellSettingsForm
  Inherits EntityForm

#Region "Interop"

  ''' <summary>
  ''' The base EntityForm learns from this property which concrete structure type it edits.
  ''' </summary>
  Protected Overrides ReadOnly Property EntityStructureType As Type
    Get
      Return GetType(TableReportElementDataTableCellSettingsStructure)
    End Get
  End Property
  ''' <summary>
  ''' Shadows the untyped base Entity with a typed view. DirectCast passes Nothing through but
  ''' throws InvalidCastException if the base holds any other structure type, and the setter stores
  ''' straight into the base property.
  ''' </summary>
  Protected Shadows Property Entity As TableReportElementDataTableCellSettingsStructure
    Get
      Return DirectCast(MyBase.Entity, TableReportElementDataTableCellSettingsStructure)
    End Get
    Set(value As TableReportElementDataTableCellSettingsStructure)
      MyBase.Entity = value
    End Set
  End Property
  ''' <summary>
  ''' Friend alias over Entity, so code outside the form hierarchy can hand in the settings and read
  ''' the edited settings back.
  ''' </summary>
  Friend Property Settings As TableReportElementDataTableCellSettingsStructure
    Get
      Return Me.Entity
    End Get
    Set(value As TableReportElementDataTableCellSettingsStructure)
      Me.Entity = value
    End Set
  End Property

#End Region

#Region "State"

  ''' <summary>
  ''' Defaults to True, so the parameterless constructor offers styling; only the constructors write
  ''' it, always before Initialize reads it.
  ''' </summary>
  Private _AllowStyling As Boolean = True
  ''' <summary>
  ''' Gets whether styling functionality should be offered or not.
  ''' </summary>
  Friend ReadOnly Property AllowStyling As Boolean
    Get
      Return _AllowStyling
    End Get
  End Property

#End Region

#Region "Construction"

  ''' <summary>
  ''' Initializes a new instance of the <see cref="TableReportElementDataTableCellSettingsForm"/> class.
  ''' </summary>
  ''' <param name="pSettings">The cell settings structure that should be edited.</param>
  ''' <param name="pAllowStyling">A boolean value indicating whether styling settings should be considered, too.</param>
  Friend Sub New(pSettings As TableReportElementDataTableCellSettingsStructure, pAllowStyling As Boolean)

    ' Entity and the styling flag are assigned before InitializeComponent and Initialize, because
    ' Initialize picks the height from AllowStyling and PerformLayouting reads Entity.Selector to
    ' decide on the compact layout.
    Me.Entity = pSettings
    _AllowStyling = pAllowStyling
    Me.InitializeComponent()
    Me.Initialize()
  End Sub

  ''' <summary>
  ''' Initializes a new instance of the <see cref="TableReportElementDataTableCellSettingsForm"/> class.
  ''' </summary>
  ''' <param name="pAllowStyling">A boolean value indicating whether styling settings should be considered, too.</param>
  Friend Sub New(pAllowStyling As Boolean)

    ' No entity is set here, so the Fallback compaction in PerformLayouting is skipped while
    ' Entity is Nothing.
    _AllowStyling = pAllowStyling
    Me.InitializeComponent()
    Me.Initialize()
  End Sub

  ''' <summary>
  ''' Initializes a new instance of the <see cref="TableReportElementDataTableCellSettingsForm"/> class.
  ''' </summary>
  Friend Sub New()

    ' Leaves AllowStyling at True and Entity unset.
    Me.InitializeComponent()
    Me.Initialize()
  End Sub

#End Region

#Region "Layouting"

  ''' <summary>
  ''' Top offsets for up to three stacked selector rows and their labels; they hold Integer.MinValue
  ''' until PerformLayouting computes them from the selector field's bottom.
  ''' </summary>
  Private Property FirstSelectorFieldTop As Integer = Integer.MinValue
  Private Property FirstSelectorLabelTop As Integer = Integer.MinValue
  Private Property SecondSelectorFieldTop As Integer = Integer.MinValue
  Private Property SecondSelectorLabelTop As Integer = Integer.MinValue
  Private Property ThirdSelectorFieldTop As Integer = Integer.MinValue
  Private Property ThirdSelectorLabelTop As Integer = Integer.MinValue

  Friend Overrides Sub Initialize()

    ' The styled height is 100 more than the unstyled one, which leaves room for the 95-high
    ' styling group plus its 5 gap; both heights go through DpiContext.Scale like every other size
    ' here.
    Me.Width = Me.DpiContext.Scale(668)
    If (Me.AllowStyling = True) Then
      Me.Height = Me.DpiContext.Scale(640)
    Else
      Me.Height = Me.DpiContext.Scale(540)
    End If
    Me.CenterToParent()
    Me.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.Title@]")
    Me.GeneralGrp.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.GeneralGrp.Title@]")
    Me.GeneralGrp_NameLbl.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.GeneralGrp.NameField.Title@]:")
    Me.CellSelectorGrp.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.CellSelectorGrp.Title@]")
    Me.CellSelectorGrp_SelectorLbl.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.CellSelectorGrp.SelectorField.Title@]:")
    Me.CellSelectorGrp_ColumnNumbersLbl.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.CellSelectorGrp.ColumnNumbersField.Title@]:")
    Me.CellSelectorGrp_RowNumbersLbl.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.CellSelectorGrp.RowNumbersField.Title@]:")
    Me.CellSelectorGrp_CellTypesLbl.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.CellSelectorGrp.CellTypesField.Title@]:")
    Me.CellSelectorGrp_ConditionLbl.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.CellSelectorGrp.ConditionField.Title@]:")
    Me.ContentGrp.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.ContentGrp.Title@]")
    Me.ContentGrp_CustomValueFld.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.ContentGrp.CustomValueField.Title@]:")
    Me.StylingGrp.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.StylingGrp.Title@]")
    Me.StylingGrp_ApplicationModeLbl.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.StylingGrp.ApplicationModeField.Title@]:")
    Me.StylingGrp_GlobalStyleLbl.Text = RuntimeContext.Localize("[@Designer.Ui.TableReportElementDataTableCellSettingsForm.StylingGrp.GlobalStyleField.Title@]:")
    ' The cell-type check boxes are captioned from DataTableCellType enum keys, through
    ' LanguageDictionary rather than RuntimeContext.Localize.
    Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.DataTopHeader@]")
    Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.TotalsTopHeader@]")
    Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.SubTotalsTopHeader@]")
    Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.DataLeftHeader@]")
    Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.TotalsLeftHeader@]")
    Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.SubTotalsLeftHeader@]")
    Me.CellSelectorGrp_CellTypes_DataFld.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.Data@]")
    Me.CellSelectorGrp_CellTypes_TotalFld.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.Total@]")
    Me.CellSelectorGrp_CellTypes_SubTotalFld.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.SubTotal@]")
    Me.CellSelectorGrp_CellTypes_FillerFld.Text = RuntimeContext.LanguageDictionary.Localize("[@Designer.Enum.DataTableCellType.Filler@]")
    ' Column numbers are limited to 1 through Integer.MaxValue; the row number fields get no range
    ' here.
    Me.CellSelectorGrp_FromColumnNumberFld.MinimumValue = 1
    Me.CellSelectorGrp_FromColumnNumberFld.MaximumValue = Integer.MaxValue
    Me.CellSelectorGrp_ToColumnNumberFld.MinimumValue = 1
    Me.CellSelectorGrp_ToColumnNumberFld.MaximumValue = Integer.MaxValue
    ' The base Initialize runs last, after size, captions and ranges are in place.
    MyBase.Initialize()
  End Sub

  Friend Overrides Sub PerformLayouting()

    ' Stays Integer.MinValue unless the Fallback branch below picks a compact height.
    Dim vPreferredDialogHeight As Integer = Integer.MinValue

    ' The base layout runs first; every margin below is derived from CancelBtn.Bottom as it stands
    ' after that call.
    MyBase.PerformLayouting()

    With Me.GeneralGrp
      ' The outer margin equals the gap below CancelBtn. With a client height of 600 and a button
      ' bottom of 588, the group sits 12 from the left and top and is 24 narrower than the client
      ' area. Every label in the form reuses this value as its Left.
      .Left = (Me.ClientRectangle.Height - Me.CancelBtn.Bottom)
      .Top = .Left
      .Width = (Me.ClientRectangle.Width - (2 * .Left))
      .Height = Me.DpiContext.Scale(67)
    End With
    With Me.GeneralGrp_NameFld
      .Top = Me.DpiContext.Scale(25)
      .Left = Me.DpiContext.Scale(162)
      .Width = Me.DpiContext.Scale(455)
      .Height = Me.DpiContext.Scale(27)
      .PerformLayouting()
    End With
    With Me.GeneralGrp_NameLbl
      .Top = Me.DpiContext.Scale(30)
      .Left = (Me.ClientRectangle.Height - Me.CancelBtn.Bottom)
    End With
    ' The selector, content and styling groups stack below GeneralGrp with a scaled gap of 5 and
    ' share its Left and Width.
    With Me.CellSelectorGrp
      .Left = Me.GeneralGrp.Left
      .Top = (Me.GeneralGrp.Bottom + Me.DpiContext.Scale(5))
      .Width = Me.GeneralGrp.Width
      .Height = Me.DpiContext.Scale(300)
    End With
    With Me.CellSelectorGrp_SelectorFld
      .Top = Me.DpiContext.Scale(25)
      .Left = Me.DpiContext.Scale(162)
      .Width = Me.GeneralGrp_NameFld.Width
      .Height = Me.DpiContext.Scale(27)
      .PerformLayouting()
    End With
    With Me.CellSelectorGrp_SelectorLbl
      .Top = Me.DpiContext.Scale(30)
      .Left = (Me.ClientRectangle.Height - Me.CancelBtn.Bottom)
    End With
    ' Field rows are 32 scaled units apart, and each label sits 3 lower than its field. If Scale
    ' returns its input and the selector field ends at 52, the fields get tops 57, 89 and 121 and
    ' the labels get 60, 92 and 124.
    Me.FirstSelectorFieldTop = (Me.CellSelectorGrp_SelectorFld.Bottom + Me.DpiContext.Scale(5))
    Me.FirstSelectorLabelTop = (Me.CellSelectorGrp_SelectorFld.Bottom + Me.DpiContext.Scale(8))
    Me.SecondSelectorFieldTop = (Me.FirstSelectorFieldTop + Me.DpiContext.Scale(32))
    Me.SecondSelectorLabelTop = (Me.FirstSelectorFieldTop + Me.DpiContext.Scale(35))
    Me.ThirdSelectorFieldTop = (Me.SecondSelectorFieldTop + Me.DpiContext.Scale(32))
    Me.ThirdSelectorLabelTop = (Me.SecondSelectorFieldTop + Me.DpiContext.Scale(35))
    With Me.CellSelectorGrp_FromColumnNumberFld
      .Left = Me.CellSelectorGrp_SelectorFld.Left
      .Top = (Me.CellSelectorGrp_SelectorFld.Bottom + Me.DpiContext.Scale(5))
      .Width = Me.DpiContext.Scale(200)
      .Height = Me.DpiContext.Scale(27)
      .PerformLayouting()
    End With
    With Me.CellSelectorGrp_ToColumnNumberFld
      .Width = Me.DpiContext.Scale(200)
      .Height = Me.DpiContext.Scale(27)
      ' Right-aligned to the selector field, so the From and To fields flank the separator label,
      ' which sits at a fixed scaled 373.
      .Left = (Me.CellSelectorGrp_SelectorFld.Right - .Width)
      .Top = Me.CellSelectorGrp_FromColumnNumberFld.Top
      .PerformLayouting()
    End With
    With Me.CellSelector_ColumnNumberSeparatorLbl
      .Top = (Me.CellSelectorGrp_FromColumnNumberFld.Top + Me.DpiContext.Scale(5))
      .Left = Me.DpiContext.Scale(373)
    End With
    With Me.CellSelectorGrp_ColumnNumbersLbl
      ' Uses the same +8 offset that FirstSelectorLabelTop holds, three below the field's +5.
      .Top = (Me.CellSelectorGrp_SelectorFld.Bottom + Me.DpiContext.Scale(8))
      .Left = (Me.ClientRectangle.Height - Me.CancelBtn.Bottom)
    End With
    With Me.CellSelectorGrp_FromRowNumberFld
      .Left = Me.CellSelectorGrp_SelectorFld.Left
      .Top = (Me.CellSelectorGrp_FromColumnNumberFld.Bottom + Me.DpiContext.Scale(5))
      .Width = Me.DpiContext.Scale(200)
      .Height = Me.DpiContext.Scale(27)
      .PerformLayouting()
    End With
    With Me.CellSelectorGrp_ToRowNumberFld
      .Width = Me.DpiContext.Scale(200)
      .Height = Me.DpiContext.Scale(27)
      .Left = (Me.CellSelectorGrp_SelectorFld.Right - .Width)
      .Top = Me.CellSelectorGrp_FromRowNumberFld.Top
      .PerformLayouting()
    End With
    With Me.CellSelector_RowNumberSeparatorLbl
      .Top = (Me.CellSelectorGrp_FromRowNumberFld.Top + Me.DpiContext.Scale(5))
      .Left = Me.DpiContext.Scale(373)
    End With
    With Me.CellSelectorGrp_RowNumbersLbl
      .Top = (Me.CellSelectorGrp_FromColumnNumberFld.Bottom + Me.DpiContext.Scale(8))
      .Left = (Me.ClientRectangle.Height - Me.CancelBtn.Bottom)
    End With
    ' The condition field takes the same row as the column number fields.
    With Me.CellSelectorGrp_ConditionFld
      .Width = Me.CellSelectorGrp_SelectorFld.Width
      .Height = Me.DpiContext.Scale(27)
      .Left = Me.CellSelectorGrp_SelectorFld.Left
      .Top = Me.CellSelectorGrp_FromColumnNumberFld.Top
      .PerformLayouting()
    End With
    With Me.CellSelectorGrp_ConditionLbl
      .Top = (Me.CellSelectorGrp_SelectorFld.Bottom + Me.DpiContext.Scale(8))
      .Left = (Me.ClientRectangle.Height - Me.CancelBtn.Bottom)
    End With
    Me.CellSelectorGrp_CellTypesBackgroundPnl.Padding = New Padding(1)
    ' The cell-type panel starts in the row below the column fields, at the same top as the row
    ' number fields, and records that top in its Tag.
    With Me.CellSelectorGrp_CellTypesPnl
      .Top = (Me.CellSelectorGrp_FromColumnNumberFld.Bottom + Me.DpiContext.Scale(5))
      .Left = Me.CellSelectorGrp_FromColumnNumberFld.Left
      .Width = Me.CellSelectorGrp_SelectorFld.Width
      .Height = Me.DpiContext.Scale(202)
      .Tag = .Top
    End With
    Me.CellSelectorGrp_CellTypesBackgroundPnl.Padding = New Padding(4, 0, 0, 0)
    ' Each check box after this one copies this size and starts 2 scaled units above the bottom of
    ' the box before it. At unit scale the tops step by 20 from -1, so the tenth box, Filler,
    ' spans 179 to 201, just inside the 202-high panel. Left stays an unscaled 4.
    With Me.CellSelectorGrp_CellTypes_DataTopHeaderFld
      .Width = Me.DpiContext.Scale(345)
      .Height = Me.DpiContext.Scale(22)
      .Top = Me.DpiContext.Scale(-1)
      .Left = 4
    End With
    With Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld
      .Size = Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Size
      .Top = (Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Bottom - Me.DpiContext.Scale(2))
      .Left = 4
    End With
    With Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld
      .Size = Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Size
      .Top = (Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld.Bottom - Me.DpiContext.Scale(2))
      .Left = 4
    End With
    With Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld
      .Size = Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Size
      .Top = (Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld.Bottom - Me.DpiContext.Scale(2))
      .Left = 4
    End With
    With Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld
      .Size = Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.Size
      .Top = (Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.Bottom - Me.DpiContext.Scale(2))
      .Left = 4
    End With
    With Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld
      .Size = Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.Size
      .Top = (Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld.Bottom - Me.DpiContext.Scale(2))
      .Left = 4
    End With
    With Me.CellSelectorGrp_CellTypes_DataFld
      .Size = Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Size
      .Top = (Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld.Bottom - Me.DpiContext.Scale(2))
      .Left = 4
    End With
    With Me.CellSelectorGrp_CellTypes_TotalFld
      .Size = Me.CellSelectorGrp_CellTypes_DataFld.Size
      .Top = (Me.CellSelectorGrp_CellTypes_DataFld.Bottom - Me.DpiContext.Scale(2))
      .Left = 4
    End With
    With Me.CellSelectorGrp_CellTypes_SubTotalFld
      .Size = Me.CellSelectorGrp_CellTypes_DataFld.Size
      .Top = (Me.CellSelectorGrp_CellTypes_TotalFld.Bottom - Me.DpiContext.Scale(2))
      .Left = 4
    End With
    With Me.CellSelectorGrp_CellTypes_FillerFld
      .Size = Me.CellSelectorGrp_CellTypes_DataFld.Size
      .Top = (Me.CellSelectorGrp_CellTypes_SubTotalFld.Bottom - Me.DpiContext.Scale(2))
      .Left = 4
    End With
    ' The label aligns with the panel top and records that top in its Tag, as the panel does.
    With Me.CellSelectorGrp_CellTypesLbl
      .Top = Me.CellSelectorGrp_CellTypesPnl.Top
      .Left = (Me.ClientRectangle.Height - Me.CancelBtn.Bottom)
      .Tag = .Top
    End With
    With Me.ContentGrp
      .Left = Me.GeneralGrp.Left
      .Top = (Me.CellSelectorGrp.Bottom + Me.DpiContext.Scale(5))
      .Width = Me.GeneralGrp.Width
      .Height = Me.DpiContext.Scale(67)
    End With
    With Me.ContentGrp_CellValueFld
      .Top = Me.DpiContext.Scale(25)
      .Left = Me.DpiContext.Scale(162)
      .Width = Me.GeneralGrp_NameFld.Width
      .Height = Me.DpiContext.Scale(27)
      .PerformLayouting()
    End With
    ' The custom-value check box stands where the other groups put their label, shifted right by 4
    ' scaled units.
    With Me.ContentGrp_CustomValueFld
      .Top = Me.DpiContext.Scale(29)
      .Left = ((Me.ClientRectangle.Height - Me.CancelBtn.Bottom) + Me.DpiContext.Scale(4))
    End With
    With Me.StylingGrp
      .Left = Me.GeneralGrp.Left
      .Top = (Me.ContentGrp.Bottom + Me.DpiContext.Scale(5))
      .Width = Me.GeneralGrp.Width
      .Height = Me.DpiContext.Scale(95)
    End With
    With Me.StylingGrp_ApplicationModeFld
      .Top = Me.DpiContext.Scale(25)
      .Left = Me.DpiContext.Scale(162)
      .Width = Me.GeneralGrp_NameFld.Width
      .Height = Me.DpiContext.Scale(27)
      .PerformLayouting()
    End With
    With Me.StylingGrp_ApplicationModeLbl
      .Top = Me.DpiContext.Scale(30)
      .Left = (Me.ClientRectangle.Height - Me.CancelBtn.Bottom)
    End With
    With Me.StylingGrp_GlobalStyleFld
      .Top = (Me.StylingGrp_ApplicationModeFld.Bottom + Me.DpiContext.Scale(5))
      .Left = Me.StylingGrp_ApplicationModeFld.Left
      .Width = Me.StylingGrp_ApplicationModeFld.Width
      .Height = Me.StylingGrp_ApplicationModeFld.Height
      .PerformLayouting()
    End With
    With Me.StylingGrp_GlobalStyleLbl
      .Top = (Me.StylingGrp_GlobalStyleFld.Top + Me.DpiContext.Scale(4))
      .Left = Me.StylingGrp_ApplicationModeLbl.Left
    End With
    ' The edit button shares the global style field's top and is aligned to that field's right
    ' end, inside its bounds.
    With Me.StylingGrp_EditCustomStyleBtn
      .Width = Me.DpiContext.Scale(28)
      .Height = Me.DpiContext.Scale(26)
      .Top = Me.StylingGrp_GlobalStyleFld.Top
      .Left = (Me.StylingGrp_GlobalStyleFld.Right - .Width)
    End With
    ' When styling is not allowed the group is hidden rather than removed; its controls are still
    ' laid out above.
    Me.StylingGrp.Visible = Me.AllowStyling

    ' The compact path moves the content group into GeneralGrp's place and hides the general and
    ' selector groups. It applies only to an entity whose stored Selector is Fallback, not to the
    ' value currently picked in the selector field.
    If ((Me.Entity IsNot Nothing) AndAlso (Entity.Selector = TableReportElementDataTableCellSettingsStructure.TableReportElementDataTableCellSettingsCellSelector.Fallback) AndAlso (Me.ContentGrp.Top <> Me.GeneralGrp.Top)) Then '//If no selector has been selected, we'll try to make the dialog more compact
      Me.ContentGrp.Top = Me.GeneralGrp.Top
      Me.StylingGrp.Top = Me.ContentGrp.Bottom + Me.DpiContext.Scale(5)
      Me.GeneralGrp.Visible = False
      Me.CellSelectorGrp.Visible = False
      If (Me.AllowStyling = True) Then
        vPreferredDialogHeight = Me.DpiContext.Scale(260)
      Else
        vPreferredDialogHeight = Me.DpiContext.Scale(160)
      End If
      ' The recursive call lays the form out again at the new size. On that pass the height
      ' already matches, so this block is skipped and the recursion stops after one level.
      If (Me.Height <> vPreferredDialogHeight) Then
        Me.Width = Me.DpiContext.Scale(668)
        Me.Height = vPreferredDialogHeight
        Me.CenterToParent()
        Me.PerformLayouting()
      End If
    End If
  End Sub

#End Region

  ''' <summary>
  ''' Enables the selector fields that the chosen selector uses and the style field of the chosen
  ''' application mode, then lays the dialog out again.
  ''' </summary>
  Private Sub UpdateUi()
    ' Both values are read from the fields, not from the entity, so the enabling follows picks
    ' that are not yet saved.
    Dim vSelector As TableReportElementDataTableCellSettingsStructure.TableReportElementDataTableCellSettingsCellSelector = Me.CellSelectorGrp_SelectorFld.GetValueAs(Of TableReportElementDataTableCellSettingsStructure.TableReportElementDataTableCellSettingsCellSelector)()
    Dim vMode As DataTableCellStyleApplicationSettingsStructure.StyleApplicationMode = Me.StylingGrp_ApplicationModeFld.GetValueAs(Of DataTableCellStyleApplicationSettingsStructure.StyleApplicationMode)()
    ' The selector's name tells what it uses, e.g. ByRowAndColumnNumber rows and columns.
    Dim vUsesColumns As Boolean = vSelector.ToString().Contains("ColumnNumber")
    ' The explicit ByRowAndColumnNumber test is needed because that name contains Row but not the
    ' substring RowNumber.
    Dim vUsesRows As Boolean = vSelector.ToString().Contains("RowNumber") OrElse (vSelector = TableReportElementDataTableCellSettingsStructure.TableReportElementDataTableCellSettingsCellSelector.ByRowAndColumnNumber)

    Me.CellSelectorGrp_FromColumnNumberFld.Enabled = vUsesColumns
    Me.CellSelectorGrp_ToColumnNumberFld.Enabled = vUsesColumns
    Me.CellSelectorGrp_FromRowNumberFld.Enabled = vUsesRows
    Me.CellSelectorGrp_ToRowNumberFld.Enabled = vUsesRows
    ' Any selector whose enum name contains CellType enables the whole check box panel.
    Me.CellSelectorGrp_CellTypesPnl.Enabled = vSelector.ToString().Contains("CellType")
    ' Only ByCustomCondition enables the condition field.
    Me.CellSelectorGrp_ConditionFld.Enabled = (vSelector = TableReportElementDataTableCellSettingsStructure.TableReportElementDataTableCellSettingsCellSelector.ByCustomCondition)
    ' GlobalStyle mode enables the style list and Custom mode enables the edit button; any other
    ' mode leaves both disabled.
    Me.StylingGrp_GlobalStyleFld.Enabled = (vMode = DataTableCellStyleApplicationSettingsStructure.StyleApplicationMode.GlobalStyle)
    Me.StylingGrp_EditCustomStyleBtn.Enabled = (vMode = DataTableCellStyleApplicationSettingsStructure.StyleApplicationMode.Custom)

    ' Lays the form out again after the enabling; the compaction inside depends on the entity's
    ' Selector, not on vSelector.
    Me.PerformLayouting()
  End Sub

#Region "Loading"

  Protected Overrides Sub LoadEntityStructure()

    Me.GeneralGrp_NameFld.Value = Me.Entity.Name
    Me.CellSelectorGrp_SelectorFld.Value = Me.Entity.Selector
    Me.CellSelectorGrp_FromColumnNumberFld.Value = Me.Entity.SelectorFromColumnNumber
    Me.CellSelectorGrp_ToColumnNumberFld.Value = Me.Entity.SelectorToColumnNumber
    Me.CellSelectorGrp_FromRowNumberFld.Value = Me.Entity.SelectorFromRowNumber
    Me.CellSelectorGrp_ToRowNumberFld.Value = Me.Entity.SelectorToRowNumber
    Me.CellSelectorGrp_ConditionFld.Value = Me.Entity.SelectorCondition
    ' Boxes are only ever checked here: a type missing from SelectorCellTypes leaves its box in
    ' whatever state it already had.
    With Me.Entity.SelectorCellTypes
      If (.Contains(DataTableCellType.DataTopHeader) = True) Then
        Me.CellSelectorGrp_CellTypes_DataTopHeaderFld.Checked = True
      End If
      If (.Contains(DataTableCellType.TotalsTopHeader) = True) Then
        Me.CellSelectorGrp_CellTypes_TotalsTopHeaderFld.Checked = True
      End If
      If (.Contains(DataTableCellType.SubTotalsTopHeader) = True) Then
        Me.CellSelectorGrp_CellTypes_SubTotalsTopHeaderFld.Checked = True
      End If
      If (.Contains(DataTableCellType.DataLeftHeader) = True) Then
        Me.CellSelectorGrp_CellTypes_DataLeftHeaderFld.Checked = True
      End If
      If (.Contains(DataTableCellType.TotalsLeftHeader) = True) Then
        Me.CellSelectorGrp_CellTypes_TotalsLeftHeaderFld.Checked = True
      End If
      If (.Contains(DataTableCellType.SubTotalsLeftHeader) = True) Then
        Me.CellSelectorGrp_CellTypes_SubTotalsLeftHeaderFld.Checked = True
      End If
      If (.Contains(DataTableCellType.Data) = True) Then
        Me.CellSelectorGrp_CellTypes_DataFld.Checked = True
      End If
      If (.Contains(DataTableCellType.Total) = True) Then
        Me.CellSelectorGrp_CellTypes_TotalFld.Checked = True
      End If
      If (.Contains(DataTableCellType.SubTotal) = True) Then
        Me.CellSelectorGrp_CellTypes_SubTotalFld.Checked = True
      End If
      If (.Contains(DataTableCellType.Filler) = True) Then
        Me.CellSelectorGrp_CellTypes_FillerFld.Checked = True
      End If
    End With
    ' Checked means the entity carries a cell value, and Nothing means it does not. A change of
    ' state raises CheckedChanged, whose handler then ties the value field's enabled state to the
    ' box.
    Me.ContentGrp_CustomValueFld.Checked = (Me.Entity.CellValue IsNot Nothing)
    Me.ContentGrp_CellValueFld.Value = Me.Entity.CellValue
    Me.StylingGrp_ApplicationModeFld.Value = Me.Entity.StyleApplicationSettings.ApplicationMode
    Me.StylingGrp_GlobalStyleFld.Value = Me.Entity.StyleApplicationSettings.GlobalStyle
    ' The custom style lives in the button's Tag until the style dialog replaces it; it may be
    ' Nothing here.
    Me.StylingGrp_EditCustomStyleBtn.Tag = Me.Entity.StyleApplicationSettings.CustomStyle
  End Sub

#End Region

#Region "Event Handling"

  ''' <summary>
  ''' Focus is set on Shown, once the form is visible, so the name field has the keyboard at first
  ''' display.
  ''' </summary>
  Private Sub TableReportElementDataTableCellSettingsForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown

    Me.GeneralGrp_NameFld.Focus()
  End Sub

  Private Sub StylingGrp_EditCustomStyleBtn_Click(sender As Object, e As EventArgs) Handles StylingGrp_EditCustomStyleBtn.Click

    ' The style dialog edits a GlobalDataTableCellStyleStructure, so the Tag's
    ' DataTableCellStyleStructure is wrapped in a fresh one below; a Nothing Tag passes DirectCast
    ' as Nothing.
    Dim vCustomDataTableCellStyleDlg As New DataTableCellStyleForm(False)
    Dim vDialogResult As Windows.Forms.DialogResult = Windows.Forms.DialogResult.Cancel
    Dim vCustomDataTableCellStyleSettings As GlobalDataTableCellStyleStructure = Nothing

    vCustomDataTableCellStyleSettings = New GlobalDataTableCellStyleStructure()
    vCustomDataTableCellStyleSettings.Style = DirectCast(Me.StylingGrp_EditCustomStyleBtn.Tag, DataTableCellStyleStructure)
    vDialogResult = vCustomDataTableCellStyleDlg.ShowDialog(vCustomDataTableCellStyleSettings)
    ' The dialog is disposed as soon as ShowDialog returns; only its result, held in
    ' vDialogResult, is used afterwards.
    vCustomDataTableCellStyleDlg.Dispose()
    ' Only OK copies the wrapper's Style back into the Tag; any other result leaves the previous
    ' style in place.
    If (vDialogResult = Windows.Forms.DialogResult.OK) Then
      Me.StylingGrp_EditCustomStyleBtn.Tag = vCustomDataTableCellStyleSettings.Style
    End If
  End Sub

  Private Sub ContentGrp_CustomValueFld_CheckedChanged(sender As Object, e As EventArgs) Handles ContentGrp_CustomValueFld.CheckedChanged

    ' The value field is enabled exactly while the custom-value box is checked.
    Me.ContentGrp_CellValueFld.Enabled = Me.ContentGrp_CustomValueFld.Checked
  End Sub

  ''' <summary>
  ''' Any selector change reruns the enabling and the layout.
  ''' </summary>
  Private Sub CellSelectorGrp_SelectorFld_SelectionChanged() Handles CellSelectorGrp_SelectorFld.SelectionChanged

    Me.UpdateUi()
  End Sub

  Private Sub StylingGrp_ApplicationModeFld_SelectionChanged() Handles StylingGrp_ApplicationModeFld.SelectionChanged

    ' Gives the Tag a new empty style when it has none, so that after a mode change the edit
    ' button has a style to wrap.
    If (Me.StylingGrp_EditCustomStyleBtn.Tag Is Nothing) Then

      Me.StylingGrp_EditCustomStyleBtn.Tag = New DataTableCellStyleStructure()
    End If
    Me.UpdateUi()
  End Sub

#End Region

End Class
End Namespace
