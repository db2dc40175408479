' A dialog for editing a SortDatasourceObjectActionStructure, made up of a datasource-object field
' and an expression field for sort specifications. The constructor runs designer setup and then
' Initialize, which sizes and localizes the form, adds a sorting requirement to the datasource
' field and finally calls the base Initialize. PerformLayouting right-aligns both fields with the
' cancel button and stacks them from the top. LoadEntityStructure and SaveEntityStructure copy the
' same two values in opposite directions, and ValidateFormData rejects the form while either value
' is missing.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class SortDatasourceObjectActionForm
    Inherits EntityForm


    'Initialisiert die Komponente
    Friend Sub New()
        MyBase.New
        
        'Initialisierung
        Me.InitializeComponent
        ' Initialize must follow InitializeComponent because it sets text and requirements on
        ' controls the designer creates.
        Me.Initialize
    End Sub

    Friend Overrides Sub Initialize()
        'Größe skalieren
        Me.Width = Me.DpiContext.Scale(500)
        Me.Height = Me.DpiContext.Scale(150)
        ' Centering happens after the size is set, so the final scaled size is what gets centered.
        Me.CenterToParent
        
        'Bezeichnungen wählen
        Me.Text = RuntimeContext.Localize("[@Designer.Ui.SortDatasourceObjectActionForm.Title@]")

        Me.DatasourceObjectLbl.Text = RuntimeContext.Localize("[@Designer.Ui.SortDatasourceObjectActionForm.DatasourceObjectField.Title@]:")
        Me.SortSpecificationsLbl.Text = RuntimeContext.Localize("[@Designer.Ui.SortDatasourceObjectActionForm.SortSpecificationsField.Title@]:")
        
        ' The requirement is added before the base Initialize runs.
        Me.DatasourceObjectFld.RequiredFeatures.Add(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.SupportsSorting)
        
        'Initialisierung
        MyBase.Initialize
    End Sub

    Friend Overrides Sub PerformLayouting()
        ' The base layout runs first because the positions below are derived from CancelBtn's
        ' Right and Bottom.
        MyBase.PerformLayouting
        
        'Oberfläche anordnen
        Dim lDatasourceObjectFld As DatasourceObjectField = Me.DatasourceObjectFld
            lDatasourceObjectFld.Width = Me.DpiContext.Scale(340)
            lDatasourceObjectFld.Height = Me.DpiContext.Scale(27)
            ' The field's right edge lines up with the cancel button's right edge. At 100 %
            ' scaling, a button ending at x = 480 puts the field at Left = 140.
            lDatasourceObjectFld.Left = Me.CancelBtn.Right - lDatasourceObjectFld.Width
            ' The top margin equals the gap between the button's bottom and the client bottom. For
            ' example, a client height of 111 with the button bottom at 101 gives Top = 10.
            lDatasourceObjectFld.Top = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
                       
            lDatasourceObjectFld.PerformLayouting
        
        Dim lDatasourceObjectLbl As Label = Me.DatasourceObjectLbl
            ' The label reuses that same margin as its left offset, mirroring the top margin.
            lDatasourceObjectLbl.Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            ' The label sits 4 scaled pixels below the field's top.
            lDatasourceObjectLbl.Top = Me.DatasourceObjectFld.Top + Me.DpiContext.Scale(4)

        Dim lSortSpecificationsFld As ExpressionField = Me.SortSpecificationsFld
            lSortSpecificationsFld.Width = Me.DatasourceObjectFld.Width
            lSortSpecificationsFld.Height = Me.DatasourceObjectFld.Height
            lSortSpecificationsFld.Left = Me.CancelBtn.Right - lSortSpecificationsFld.Width
            ' The second field copies the first field's size and alignment and sits 6 scaled
            ' pixels below it.
            lSortSpecificationsFld.Top = Me.DatasourceObjectFld.Bottom + Me.DpiContext.Scale(6)

            lSortSpecificationsFld.PerformLayouting
        
        Dim lDatasourceLbl As Label = Me.SortSpecificationsLbl
            lDatasourceLbl.Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            lDatasourceLbl.Top = Me.SortSpecificationsFld.Top + Me.DpiContext.Scale(4)
    End Sub

    ''' <summary>
    ''' The checks run in order, so only the first missing value is reported. A missing datasource
    ''' object is shown even when the sort specifications are also empty.
    ''' </summary>
    Protected Overrides Function ValidateFormData() As Boolean   
        If Me.DatasourceObjectFld.Value Is Nothing Then
            System.Windows.Forms.MessageBox.Show(
                        RuntimeContext.Localize("[@Designer.Ui.SortDatasourceObjectActionForm.ValidationMessage.SelectDatasourceObject@]"), 
                        RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), 
                        MessageBoxButtons.OK, 
                        MessageBoxIcon.Warning
                    )
            Return false
        ElseIf Me.SortSpecificationsFld.Value Is Nothing Then
            System.Windows.Forms.MessageBox.Show(
                        RuntimeContext.Localize("[@Designer.Ui.SortDatasourceObjectActionForm.ValidationMessage.SelectSortSpecifications@]"), 
                        RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), 
                        MessageBoxButtons.OK, 
                        MessageBoxIcon.Warning
                    )
            Return false
        Else
            Return true
        End If
    End Function

    '-------------------
    ' Datenaustausch
    '-------------------

    Protected Shadows Property Entity As SortDatasourceObjectActionStructure
        Get
            ' The base entity is cast with CType, so a base entity of any other type raises an
            ' InvalidCastException.
            Return CType(MyBase.Entity, SortDatasourceObjectActionStructure)
        End Get
        Set(value As SortDatasourceObjectActionStructure)
            MyBase.Entity = value
        End Set
    End Property

    ''' <summary>
    ''' Reports the structure type this form edits.
    ''' </summary>
    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(SortDatasourceObjectActionStructure)
        End Get
    End Property

    ''' <summary>
    ''' Must stay symmetric with SaveEntityStructure so that a load followed by a save leaves the
    ''' entity unchanged.
    ''' </summary>
    Protected Overrides Sub LoadEntityStructure()
        Me.DatasourceObjectFld.Value = Me.Entity.DatasourceObject
        Me.SortSpecificationsFld.Value = Me.Entity.SortSpecifications
    End Sub
    
    Protected Overrides Sub SaveEntityStructure()
        Me.Entity.DatasourceObject = Me.DatasourceObjectFld.Value
        Me.Entity.SortSpecifications = Me.SortSpecificationsFld.Value
    End Sub
End Class
End Namespace
