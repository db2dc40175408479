' Dialog for editing a FilterDynamicDatasourceFieldsActionStructure, built on the EntityForm base.
' The user picks a target and a source datasource, then picks two field names from the selected
' source's cached field names, and sets three checkbox options. LoadEntityStructure copies the
' entity into the controls, and ValidateFormData requires all four selections. SaveEntityStructure
' writes the controls back, resolving the datasource Guids through GetDatasource. Changing the
' source datasource rebuilds both field-name lists.
Imports QuabeTor.Designer.Data.DataContext
Imports QuabeTor.Designer.Runtime.RuntimeContext
Imports QuabeTor.Interop

Namespace Ui
Friend Class FilterDynamicDatasourceFieldsActionForm
    Inherits EntityForm
    #Region "Constructors"
    ''' <summary>
    ''' InitializeComponent must run before Initialize, because Initialize assigns text to the
    ''' controls that InitializeComponent creates.
    ''' </summary>
    Friend Sub New()
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        'Add Initialization inside the Initialize method.
        Initialize()
    End Sub
    #End Region

    #Region "Overrides"
    ''' <summary>
    ''' Sizes and centres the form, and fills in every caption from localization keys before the
    ''' base initialization runs. The label captions append a colon after the localized text.
    ''' </summary>
    Friend Overrides Sub Initialize()
        ' Scaling keeps the 700 by 335 design size proportional on high-DPI displays.
        MyBase.Width  = Me.DpiContext.Scale(700)
        MyBase.Height = Me.DpiContext.Scale(335)
        MyBase.CenterToParent()

        Me.Text = Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.Title@]")
        Me.TargetDatasourceLbl.Text = Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.TargetDatasourceField.Title@]:")
        Me.SourceDatasourceLbl.Text = Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.SourceDatasourceField.Title@]:")
        Me.FieldNamesFieldNameLbl.Text = Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.FieldNamesFieldNameField.Title@]:")
        Me.ValuesFieldNameLbl.Text = Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.ValuesFieldNameField.Title@]:")

        Me.SettingsGrp.Text = Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.SettingsGrp.Title@]")
        Me.SettingsGrp_InvertFilterFld.Text = Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.SettingsGrp.InvertFilterFld.Title@]")
        Me.SettingsGrp_PerformMatchFilterFld.Text = Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.SettingsGrp.PerformMatchFilterFld.Title@]")
        Me.SettingsGrp_IsOptionalFld.Text = Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.SettingsGrp.IsOptionalFld.Title@]")

        MyBase.Initialize()
    End Sub

    ''' <summary>
    ''' Runs the base layout first, then positions this form's controls relative to CancelBtn and
    ''' OkayBtn.
    ''' </summary>
    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        ' The four input fields share one 500-unit width and right-align with CancelBtn.Right.
        ' Each later field copies this field's Width and Left.
        With Me.TargetDatasourceFld
            .Width = Me.DpiContext.Scale(500)
            .Height = Me.DpiContext.Scale(27)
            .Left = Me.CancelBtn.Right - .Width
            .Top = Me.ClientRectangle.Height - Me.CancelBtn.Bottom 
            .Padding = New Padding(Me.DpiContext.Scale(10), Me.DpiContext.Scale(10), Me.DpiContext.Scale(10), Me.DpiContext.Scale(10))
            .PerformLayouting()
        End With
        With Me.TargetDatasourceLbl
            .Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom 
            ' The 4-unit offset lines the label's text up with the text inside the 27-unit-high
            ' field beside it.
            .Top = Me.TargetDatasourceFld.Top + Me.DpiContext.Scale(4)
        End With

        With Me.SourceDatasourceFld
            .Width = Me.TargetDatasourceFld.Width
            .Height = Me.DpiContext.Scale(27)
            .Left = Me.TargetDatasourceFld.Left
            ' Fields stack 7 scaled units apart. At scale 1, if this target field's Bottom is 40,
            ' the source field spans 47 to 74, and the field-names field starts at 81.
            .Top = Me.TargetDatasourceFld.Bottom+ Me.DpiContext.Scale(7)
            .Padding = New Padding(Me.DpiContext.Scale(10), Me.DpiContext.Scale(10), Me.DpiContext.Scale(10), Me.DpiContext.Scale(10))
            .PerformLayouting()
        End With
        With Me.SourceDatasourceLbl
            ' Every label takes its Left from TargetDatasourceLbl, so all labels share one column.
            .Left = Me.TargetDatasourceLbl.Left
            .Top = Me.SourceDatasourceFld.Top + Me.DpiContext.Scale(4)
        End With

        With Me.FieldNamesFieldNameFld
            .Width = Me.TargetDatasourceFld.Width
            .Height = Me.DpiContext.Scale(27)
            .Left = Me.TargetDatasourceFld.Left
            .Top = Me.SourceDatasourceFld.Bottom + Me.DpiContext.Scale(7)
            .Padding = New Padding(Me.DpiContext.Scale(10), Me.DpiContext.Scale(10), Me.DpiContext.Scale(10), Me.DpiContext.Scale(10))
            .PerformLayouting()
        End With
        With Me.FieldNamesFieldNameLbl
            .Left = Me.TargetDatasourceLbl.Left
            .Top = Me.FieldNamesFieldNameFld.Top + Me.DpiContext.Scale(4)
        End With

        With Me.ValuesFieldNameFld
            .Width = Me.TargetDatasourceFld.Width
            .Height = Me.DpiContext.Scale(27)
            .Left = Me.TargetDatasourceFld.Left
            .Top = Me.FieldNamesFieldNameFld.Bottom + Me.DpiContext.Scale(7)
            .Padding = New Padding(Me.DpiContext.Scale(10), Me.DpiContext.Scale(10), Me.DpiContext.Scale(10), Me.DpiContext.Scale(10))
            .PerformLayouting()
        End With
        With Me.ValuesFieldNameLbl
            .Left = Me.TargetDatasourceLbl.Left
            .Top = Me.ValuesFieldNameFld.Top + Me.DpiContext.Scale(4)
        End With

        With Me.SettingsGrp
            ' Subtracting twice the label column's Left gives the group equal margins on the left
            ' and right.
            .Width = Me.ClientRectangle.Width - (2 * Me.TargetDatasourceLbl.Left)
            .Height = Me.DpiContext.Scale(110)
            .Left = Me.TargetDatasourceLbl.Left 
            ' The group sits 5 units above the OK button. For example, with OkayBtn.Top at 290 and
            ' scale 1, Top is 290 - 110 - 5 = 175.
            .Top = Me.OkayBtn.Top - .Height - Me.DpiContext.Scale(5)
        End With
        With Me.SettingsGrp_InvertFilterFld
            .Left = Me.DpiContext.Scale(15)
            .Top = Me.DpiContext.Scale(25)
            ' Only this checkbox creates a font. The other two checkboxes reuse it, so changing it
            ' here restyles all three.
            .Font = New Drawing.Font("Segoe UI", 9.75!, FontStyle.Regular)
        End With
        With Me.SettingsGrp_PerformMatchFilterFld
            .Left = Me.SettingsGrp_InvertFilterFld.Left
            .Top = Me.SettingsGrp_InvertFilterFld.Bottom + Me.DpiContext.Scale(7)
            .Font = Me.SettingsGrp_InvertFilterFld.Font
        End With
        With Me.SettingsGrp_IsOptionalFld
            .Left = Me.SettingsGrp_InvertFilterFld.Left
            .Top = Me.SettingsGrp_PerformMatchFilterFld.Bottom+ Me.DpiContext.Scale(7)
            .Font = Me.SettingsGrp_InvertFilterFld.Font
        End With
    End Sub

    ''' <summary>
    ''' Checks the four selections in order and stops at the first missing one. It shows a localized
    ''' warning for that field and returns False, so only one message appears at a time.
    ''' </summary>
    Protected Overrides Function ValidateFormData() As Boolean
        If (Me.TargetDatasourceFld.Value Is Nothing) Then
            MessageBox.Show(Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.ValidationMessage.SelectTargetDatasource@]"), Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        If (Me.SourceDatasourceFld.Value Is Nothing) Then
            MessageBox.Show(Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.ValidationMessage.SelectSourceDatasource@]"), Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        If (Me.FieldNamesFieldNameFld.Value Is Nothing) Then
            MessageBox.Show(Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.ValidationMessage.SelectFieldNamesField@]"), Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        If (Me.ValuesFieldNameFld.Value Is Nothing) Then
            MessageBox.Show(Localize("[@Designer.Ui.FilterDynamicDatasourceFieldsActionForm.ValidationMessage.SelectValuesField@]"), Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Return True
    End Function 

    ''' <summary>
    ''' A null datasource on the entity leaves its field unselected. Field names are assigned after
    ''' the source datasource is set, and a change to the source selection clears both field-name
    ''' lists.
    ''' </summary>
    Protected Overrides Sub LoadEntityStructure()
        If (Me.Entity.TargetDatasource IsNot Nothing) Then 
            Me.TargetDatasourceFld.Value = Me.Entity.TargetDatasource.Id
        End If

        If (Me.Entity.SourceDatasource IsNot Nothing) Then 
            Me.SourceDatasourceFld.Value = Me.Entity.SourceDatasource.Id
        End If

        Me.FieldNamesFieldNameFld.Value  = Me.Entity.FieldNamesFieldName
        Me.ValuesFieldNameFld.Value = Me.Entity.ValuesFieldName

        Me.SettingsGrp_InvertFilterFld.Checked = Me.Entity.InvertFilter
        Me.SettingsGrp_PerformMatchFilterFld.Checked = Me.Entity.PerformMatchFilter
        Me.SettingsGrp_IsOptionalFld.Checked = Me.Entity.IsOptional
    End Sub

    ''' <summary>
    ''' Each datasource selection is read as a Guid and resolved to a datasource object through
    ''' GetDatasource. The field names are stored as plain strings.
    ''' </summary>
    Protected Overrides Sub SaveEntityStructure()
        Me.Entity.TargetDatasource = GetDatasource(Me.TargetDatasourceFld.GetValueAs(Of Guid)())
        Me.Entity.SourceDatasource= GetDatasource(Me.SourceDatasourceFld.GetValueAs(Of Guid)())
        Me.Entity.FieldNamesFieldName = Me.FieldNamesFieldNameFld.GetValueAs(Of String)()
        Me.Entity.ValuesFieldName = Me.ValuesFieldNameFld.GetValueAs(Of String)()
        Me.Entity.InvertFilter = Me.SettingsGrp_InvertFilterFld.Checked
        Me.Entity.PerformMatchFilter = Me.SettingsGrp_PerformMatchFilterFld.Checked
        Me.Entity.IsOptional = Me.SettingsGrp_IsOptionalFld.Checked
    End Sub
    #End Region

    #Region "Methods"
    ''' <summary>
    ''' Rebuilds both field-name drop-downs whenever the source datasource changes, so they only
    ''' list fields of the current source. The old items are cleared first, which leaves both lists
    ''' empty when the source is deselected.
    ''' </summary>
    Private Sub SourceDatasourceFieldFld_SelectionChanged() Handles SourceDatasourceFld.SelectionChanged
        ' The Using block disposes the lock on every exit path, including the early Return.
        Using DatasourceLock = CreateLock()
            Me.FieldNamesFieldNameFld.ClearItems()
            Me.ValuesFieldNameFld.ClearItems()

            If (Me.SourceDatasourceFld.Value Is Nothing) Then
                Return
            End If 

            ' The field names come from the cache for the selected source and are sorted
            ' alphabetically. The same sorted names fill both lists.
            For Each fieldName In GetDatasourceCache(CType(Me.SourceDatasourceFld.Value, Guid)).FieldNames.Select(Function(qFieldName) qFieldName).OrderBy(Function(qFieldName) qFieldName)
                ' Each item uses the field name for both arguments, so the string that
                ' GetValueAs(Of String) reads back is the field name itself.
                Me.FieldNamesFieldNameFld.AddItem(New DropDownItem(fieldName,  fieldName))
                Me.ValuesFieldNameFld.AddItem(New DropDownItem(fieldName,  fieldName))
            Next 
        End Using
    End Sub
    #End Region

    #Region "Properties"
    ''' <summary>
    ''' Tells the EntityForm base which structure type this form edits.
    ''' </summary>
    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(FilterDynamicDatasourceFieldsActionStructure)
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base Entity with a typed view, so members such as TargetDatasource can be used
    ''' without casts. Both the getter and the setter pass straight through to MyBase.Entity.
    ''' </summary>
    Protected Shadows Property Entity As FilterDynamicDatasourceFieldsActionStructure
        Get
            Return MyBase.Entity
        End Get
        Set 
            MyBase.Entity = Value
        End Set
    End Property
    #End Region
End Class
End Namespace
