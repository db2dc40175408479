' Dialog that edits a RemoveDatasourceFieldFilterRestrictionsActionStructure through a single
' datasource field picker, built on EntityForm's overridable steps. EntityStructureType names the
' edited type, LoadEntityStructure and SaveEntityStructure copy DatasourceField between the entity
' and the picker, and ValidateFormData rejects an empty choice with a warning. The constructor
' builds the designer controls first and then runs Initialize, which sets size, position and
' localized texts before handing over to the base.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime

Namespace Ui
Friend Class RemoveDatasourceFieldFilterRestrictionsActionForm
    Inherits EntityForm

#Region "Non-Public Properties"

    ''' <summary>
    ''' Tells the base form which structure type this dialog edits.
    ''' </summary>
    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(RemoveDatasourceFieldFilterRestrictionsActionStructure)
        End Get
    End Property

    ''' <summary>
    ''' Hides the base Entity with a typed view; both accessors go through MyBase.Entity, so the
    ''' base and this form share one value.
    ''' </summary>
    Protected Shadows Property Entity As RemoveDatasourceFieldFilterRestrictionsActionStructure
        Get
            Return CType(MyBase.Entity, RemoveDatasourceFieldFilterRestrictionsActionStructure)
        End Get
        Set(value As RemoveDatasourceFieldFilterRestrictionsActionStructure)
            MyBase.Entity = value
        End Set
    End Property

#End Region

#Region "Non-Public Constructors"

    ''' <remarks>
    ''' Perform configuration after component initialization, that could not be achieved using Visual Studio designer.
    ''' </remarks>
    Friend Sub New()
        MyBase.New()

        Me.InitializeComponent()

        ' Runs after InitializeComponent because it sets texts on controls the designer code
        ' creates.
        Me.Initialize()
    End Sub

#End Region

#Region "Non-Public Methods"

    Friend Overrides Sub Initialize()
        ' Size Initialization - 1 Datasource field
        Me.Width = Me.DpiContext.Scale(500)
        Me.Height = Me.DpiContext.Scale(130)

        ' Centering follows the size assignment so it uses the final dimensions.
        Me.CenterToParent()

        Me.Text = RuntimeContext.Localize("[@Designer.Ui.RemoveDatasourceFieldFilterRestrictionsActionForm.Title@]")
        Me.DatasourceFieldLbl.Text = RuntimeContext.Localize("[@Designer.Ui.RemoveDatasourceFieldFilterRestrictionsActionForm.DatasourceFieldField.Title@]:")

        ' The base step runs last, after this form's own size and texts are in place.
        MyBase.Initialize()
    End Sub

    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        With Me.DatasourceFieldFld
            .Width = Me.DpiContext.Scale(370)
            .Height = Me.DpiContext.Scale(27)
            ' Right-aligns the field with the cancel button.
            .Left = Me.CancelBtn.Right - .Width
            ' Places the field as far from the top as the cancel button's bottom is from the
            ' client bottom, e.g. a client height of 130 and a button bottom of 120 give a top of
            ' 10.
            .Top = Me.ClientRectangle.Height - Me.CancelBtn.Bottom

            .PerformLayouting()
        End With

        With Me.DatasourceFieldLbl
            ' Reuses that same gap as the label's left margin; the top offset lines the label up
            ' with the field's text.
            .Left = (Me.ClientRectangle.Height - Me.CancelBtn.Bottom)
            .Top = Me.DatasourceFieldFld.Top + Me.DpiContext.Scale(4)
        End With
    End Sub

#End Region

#Region "Non-Public Methods"

    Protected Overrides Function ValidateFormData() As Boolean
        ' With no field chosen, a localized warning is shown and False is returned.
        If Me.DatasourceFieldFld.Value Is Nothing Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.RemoveDatasourceFieldFilterRestrictionsActionForm.ValidationMessage.SelectDatasourceField@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Return False
        Else
            Return True
        End If
    End Function

    Protected Overrides Sub LoadEntityStructure()
        Me.DatasourceFieldFld.Value = Me.Entity.DatasourceField
    End Sub

    Protected Overrides Sub SaveEntityStructure()
        Me.Entity.DatasourceField = Me.DatasourceFieldFld.Value
    End Sub

#End Region
End Class
End Namespace
