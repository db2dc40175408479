' Edits one grid-cell extraction parameter structure through a checkbox that marks the cell as
' empty and a field for a sub-chart identifier. Initialize sizes the form, sets its localized
' texts and attaches the checkbox handler before handing over to the base form.
' LoadEntityStructure copies the structure into the controls, and ValidateFormData refuses to
' accept them when the cell is not empty but has no identifier. SaveEntityStructure then writes
' the controls back into the structure.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Partial Friend Class TrueChartExtractionParametersGridCellForm
    Inherits EntityForm

#Region "--- ENTITY PROCESSING ---"

    ''' <summary>
    ''' Tells the base form which structure type this form edits.
    ''' </summary>
    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(TrueChartGraphicExtractionParametersGridCellStructure)
        End Get
    End Property

    ''' <summary>
    ''' Re-exposes the base entity under its concrete type; DirectCast throws InvalidCastException
    ''' if the base holds any other type.
    ''' </summary>
    Protected Shadows Property Entity As TrueChartGraphicExtractionParametersGridCellStructure
        Get
            Return DirectCast(MyBase.Entity, TrueChartGraphicExtractionParametersGridCellStructure)
        End Get
        Set(value As TrueChartGraphicExtractionParametersGridCellStructure)
            MyBase.Entity = value
        End Set
    End Property

#End Region

#Region "--- CONSTRUCTION ---"

    Friend Sub New()

        ' Этот вызов является обязательным для конструктора форм Windows Forms.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Initialize()

    End Sub

#End Region

    ''' <summary>
    ''' The size is set before CenterToParent so that centering uses the final scaled dimensions.
    ''' </summary>
    Friend Overrides Sub Initialize()
        Width = DpiContext.Scale(500.0F)
        Height = DpiContext.Scale(155.0F)
        CenterToParent()

        Text = RuntimeContext.Localize("[@Designer.Ui.TrueChartExtractionParametersGridCellForm.Title@]")
        IsEmptyFld.Text = RuntimeContext.Localize("[@Designer.Ui.TrueChartExtractionParametersGridCellForm.IsEmptyField.Title@]:")

        SubChartIdLbl.Text = RuntimeContext.Localize("[@Designer.Ui.TrueChartExtractionParametersGridCellForm.SubChartIdField.Title@]:")

        ' Добавление обработчиков событий
        AddHandler IsEmptyFld.CheckedChanged, (Sub() OnIsEmptyChanged())

        MyBase.Initialize()
    End Sub

    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        With IsEmptyFld
            .Height = DpiContext.Scale(27.0F)
            .Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            .Top = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
        End With

        With SubChartIdFld
            .Width = DpiContext.Scale(340.0F)
            .Height = DpiContext.Scale(27.0F)
            ' Right-aligns the field with the Cancel button. For example, if CancelBtn.Right is
            ' 480 at 100% scale, Left is 480 - 340 = 140.
            .Left = Me.CancelBtn.Right - .Width
            .Top = Me.IsEmptyFld.Bottom + DpiContext.Scale(6.0F)

            .PerformLayouting()
        End With

        With SubChartIdLbl
            .Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            ' The 4-unit offset lowers the label so it sits beside the field's text.
            .Top = Me.SubChartIdFld.Top + DpiContext.Scale(4.0F)
        End With
    End Sub

    Protected Overrides Function ValidateFormData() As Boolean
        ' Validates data entered into form fields.
        '   RETURN: Заполнены ли значения параметров в форме

        ' Проверка на пустое значение идентификатора и флага is empty.
        If Not IsEmptyFld.Checked AndAlso SubChartIdFld.Value = String.Empty Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.TrueChartExtractionParametersGridCellForm.ValidationMessage.EnterSubChartId@]"),
                            RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)

            Return False
        End If

        Return True
    End Function

    Protected Overrides Sub LoadEntityStructure()
        ' Загружаем данные из структуры.
        IsEmptyFld.Checked = Entity.IsEmpty
        ' Setting Checked raises CheckedChanged when the value differs, so the field's enabled
        ' state follows the loaded flag.
        SubChartIdFld.Value = Entity.SubChartId
    End Sub

    Protected Overrides Sub SaveEntityStructure()
        ' Сохраняем данные в структуру.
        Entity.IsEmpty = IsEmptyFld.Checked
        ' An empty cell always stores String.Empty, so a leftover identifier in the disabled field
        ' is discarded.
        Entity.SubChartId = If(Entity.IsEmpty, String.Empty, SubChartIdFld.Value)
    End Sub

#Region "--- EVENTS HANDLERS ---"

    Private Sub OnIsEmptyChanged()
        ' Активируем поле в зависимости от состояния чекбокса.
        SubChartIdFld.Enabled = Not IsEmptyFld.Checked
    End Sub

#End Region

End Class

End Namespace
