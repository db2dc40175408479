' Edits an initialize-data-source-object action in a dialog. The constructor creates the controls
' and then calls Initialize, which sets the DPI-scaled size, centers the form, localizes the
' captions and limits the picker before the base setup runs. EntityForm uses EntityStructureType
' and the typed Entity to drive loading and saving. LoadEntityStructure and SaveEntityStructure
' copy DatasourceObject between the entity and the picker, and ValidateFormData sits between them
' to reject an empty choice.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui

Partial Friend Class InitializeDatasourceObjectActionForm : Inherits EntityForm

    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(InitializeDatasourceObjectActionStructure)
        End Get
    End Property

#Region "Entity"

    ''' <summary>
    ''' Casts the base Entity to this form's structure type; an object of any other type makes the
    ''' getter throw, and Nothing is returned as is.
    ''' </summary>
    Protected Shadows Property Entity As InitializeDatasourceObjectActionStructure
        Get
            Return CType(MyBase.Entity, InitializeDatasourceObjectActionStructure)
        End Get
        Set(value As InitializeDatasourceObjectActionStructure)
            MyBase.Entity = value
        End Set
    End Property

#End Region

    Friend Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Initialize()

    End Sub

    Friend Overrides Sub Initialize()
        ' Initialize →
        MyBase.Width = Me.DpiContext.Scale(500)
        MyBase.Height = Me.DpiContext.Scale(120)

        MyBase.CenterToParent()

        Me.Text = RuntimeContext.Localize("[@Designer.Ui.InitializeDatasourceObjectActionForm.Title@]")

        Me.DatasourceObjectLbl.Text = RuntimeContext.Localize("[@Designer.Ui.InitializeDatasourceObjectActionForm.DatasourceObjectField.Title@]:")
        Me.DatasourceObjectFld.RequiredFeatures.Add(DatasourceObjectTypeFeatureStructure.DatasourceObjectTypeFeatureType.SupportsInitialization)

        MyBase.Initialize()
        ' Initialize ←
    End Sub

    Friend Overrides Sub PerformLayouting()
        ' Perform layouting →
        MyBase.PerformLayouting()
        With Me.DatasourceObjectFld
            .Width = Me.DpiContext.Scale(340)
            .Height = Me.DpiContext.Scale(27)
            ' Right edge is aligned with CancelBtn's right edge: a CancelBtn.Right of 480 with a
            ' width of 340 gives a Left of 140.
            .Left = Me.CancelBtn.Right - .Width
            .Top = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            .PerformLayouting()
        End With
        With Me.DatasourceObjectLbl
            .Left = Me.ClientRectangle.Height - Me.CancelBtn.Bottom
            .Top = Me.DatasourceObjectFld.Top + Me.DpiContext.Scale(4)
        End With
        ' Perform layouting ←
    End Sub

    ''' <summary>
    ''' Shows a localized warning box and returns False while nothing is picked; any non-Nothing
    ''' pick passes.
    ''' </summary>
    Protected Overrides Function ValidateFormData() As Boolean
        ' Validate form data →
        If (Me.DatasourceObjectFld.Value Is Nothing) Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.InitializeDatasourceObjectActionForm.ValidationMessage.SelectButton@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
        ' Validate form data ←
    End Function

    Protected Overrides Sub LoadEntityStructure()
        ' Load entity structure →
        Me.DatasourceObjectFld.Value = Me.Entity.DatasourceObject
        ' Load entity structure ←
    End Sub

    Protected Overrides Sub SaveEntityStructure()
        ' Save entity structure →
        Me.Entity.DatasourceObject = Me.DatasourceObjectFld.Value
        ' Save entity structure ←
    End Sub

End Class

End Namespace
