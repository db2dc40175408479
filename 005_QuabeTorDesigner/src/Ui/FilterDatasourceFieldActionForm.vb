' Dialog for editing a filter-on-datasource-field action: the user picks a datasource field, edits
' a list of filter values and toggles four filter options. The base EntityForm drives the flow.
' LoadEntityStructure copies the typed Entity into the controls, ValidateFormData gates saving,
' and SaveEntityStructure copies the controls back. Layout is recomputed in PerformLayouting from
' the form size and the base buttons, with every pixel value scaled through DpiContext.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Ui
Imports QuabeTor.Interop

Namespace Ui
Friend Class FilterDatasourceFieldActionForm
    Inherits EntityForm

    ''' <summary>
    ''' Initializes a new instance of the <see cref="FilterDatasourceFieldActionForm"/> class.
    ''' </summary>
    Friend Sub New()

        InitializeComponent()
        Initialize()

    End Sub

    ''' <summary>
    ''' Performs UI layouting based on form size.
    ''' </summary>
    Friend Overrides Sub PerformLayouting()
        ' Runs first because the positions below are computed from OkayBtn and CancelBtn.
        MyBase.PerformLayouting()

        ' Row 1.
        With Me.DatasourceFieldFld
            .Width = Me.DpiContext.Scale(570)
            .Height = Me.DpiContext.Scale(27)
            ' Right-aligns the field with the right edge of the Cancel button.
            .Left = Me.CancelBtn.Right - .Width
            ' Reuses the gap below the Cancel button as the top margin. For example, a client
            ' height of 600 and CancelBtn.Bottom of 585 give Top = 15.
            .Top = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            .Padding = New Padding(Me.DpiContext.Scale(10), Me.DpiContext.Scale(10), Me.DpiContext.Scale(10), Me.DpiContext.Scale(10))
            .PerformLayouting()
        End With

        With Me.DatasourceFieldLbl
            ' Uses the same gap as the left margin, so the form keeps equal outer margins.
            .Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            ' The 4-pixel offset lines the label text up vertically with the taller field.
            .Top = Me.DatasourceFieldFld.Top + Me.DpiContext.Scale(4)

        End With

        With Me.SettingsGrp
            ' Subtracting twice the left margin leaves the same margin on the right.
            .Width = Me.ClientRectangle.Width - (2 * Me.DatasourceFieldLbl.Left)
            .Height = Me.DpiContext.Scale(142)
            .Left = Me.DatasourceFieldLbl.Left
            ' Docks the group 5 scaled pixels above the OK button.
            .Top = Me.OkayBtn.Top - .Height - Me.DpiContext.Scale(5)

        End With

        With Me.SettingsGrp_InvertFilterFld
            .Left = Me.DpiContext.Scale(15)
            .Top = Me.DpiContext.Scale(25)
            .Font = New Drawing.Font("Segoe UI", 9.75!, FontStyle.Regular)

        End With

        With Me.SettingsGrp_PerformMatchFilterFld
            .Left = Me.SettingsGrp_InvertFilterFld.Left
            ' The checkboxes stack downward with a 7-pixel gap and share the first box's font.
            .Top = Me.SettingsGrp_InvertFilterFld.Bottom + Me.DpiContext.Scale(7)
            .Font = Me.SettingsGrp_InvertFilterFld.Font

        End With

        With Me.SettingsGrp_RemoveFilterIfListIsEmptyFld
            .Left = Me.SettingsGrp_InvertFilterFld.Left
            .Top = Me.SettingsGrp_PerformMatchFilterFld.Bottom + Me.DpiContext.Scale(7)
            .Font = Me.SettingsGrp_InvertFilterFld.Font

        End With

        With Me.SettingsGrp_IsOptionalFld
            .Left = Me.SettingsGrp_InvertFilterFld.Left
            .Top = Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.Bottom + Me.DpiContext.Scale(7)
            .Font = Me.SettingsGrp_InvertFilterFld.Font

        End With

        ' Row 2.
        With Me.ValuesGrp
            .Left = Me.DatasourceFieldLbl.Left
            .Top = Me.DatasourceFieldFld.Bottom + Me.DpiContext.Scale(5)
            .Width = Me.ClientRectangle.Width - (2 * .Left)
            ' Depends on SettingsGrp.Top, so SettingsGrp must be placed before this block. For
            ' example, SettingsGrp.Top 400 and a group Top of 50 give Height = 400 - 50 - 10 =
            ' 340.
            .Height = Me.SettingsGrp.Top - .Top - Me.DpiContext.Scale(10)
            .Padding = New Padding(Me.DpiContext.Scale(10))
            ' Re-lays out the inner values editor after its group has been resized.
            Me.ValuesGrp_ValuesFld.PerformLayouting()
        End With

    End Sub

    ''' <summary>
    ''' Validates form data.
    ''' </summary>
    ''' <returns><c>true</c> if all data is valid; <c>false</c> otherwise.</returns>
    Protected Overrides Function ValidateFormData() As Boolean

        ' Datasource Field.
        If Me.DatasourceFieldFld.Value Is Nothing Then
            ' Only the datasource field is required. The value list and checkboxes are never
            ' validated.
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.FilterDatasourceFieldActionForm.ValidationMessage.SelectDatasourceField@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Loads the entity structure to the UI.
    ''' </summary>
    Protected Overrides Sub LoadEntityStructure()

        ' Assigned before Values so that the values editor's source field and its list come from
        ' the same entity.
        Me.DatasourceFieldFld.Value = Me.Entity.DatasourceField
        Me.ValuesGrp_ValuesFld.Value = Me.Entity.Values

        Me.SettingsGrp_InvertFilterFld.Checked = Me.Entity.InvertFilter
        Me.SettingsGrp_PerformMatchFilterFld.Checked = Me.Entity.PerformMatchFilter
        Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.Checked = Me.Entity.RemoveFilterIfListIsEmpty
        Me.SettingsGrp_IsOptionalFld.Checked = Me.Entity.IsOptional


    End Sub

    ''' <summary>
    ''' Saves the entity structure from the UI.
    ''' </summary>
    Protected Overrides Sub SaveEntityStructure()

        Me.Entity.DatasourceField = Me.DatasourceFieldFld.Value

        Me.Entity.InvertFilter = Me.SettingsGrp_InvertFilterFld.Checked
        Me.Entity.PerformMatchFilter = Me.SettingsGrp_PerformMatchFilterFld.Checked
        Me.Entity.RemoveFilterIfListIsEmpty = Me.SettingsGrp_RemoveFilterIfListIsEmptyFld.Checked
        Me.Entity.IsOptional = Me.SettingsGrp_IsOptionalFld.Checked

    End Sub

    ''' <summary>
    ''' Method invoked when the value in <see cref="DatasourceFieldFld"/> value field is changed.
    ''' </summary>
    Private Sub DatasourceFieldFld_ValueChanged(pValue As DatasourceFieldReferenceStructure) Handles DatasourceFieldFld.ValueChanged

        ' Keeps the values editor bound to whichever datasource field is currently selected.
        Me.ValuesGrp_ValuesFld.DatasourceField = pValue

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Gets the type of entity structure managed by this instance.
    ''' </summary>
    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(FilterDatasourceFieldActionStructure)
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the entity structure of the entity managed by this instance.
    ''' </summary>
    Protected Shadows Property Entity As FilterDatasourceFieldActionStructure
        Get
            ' Gives typed access to the base entity. DirectCast throws if the base holds a
            ' different structure type.
            Return DirectCast(MyBase.Entity, FilterDatasourceFieldActionStructure)
        End Get
        Set(ByVal value As FilterDatasourceFieldActionStructure)
            MyBase.Entity = value
        End Set
    End Property

#End Region


End Class
End Namespace
