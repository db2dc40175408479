' A dialog that edits a reload-datasource action by letting the user pick one datasource from a
' drop-down. Initialize sizes and labels the form before the base initialization runs.
' LoadSupportingData fills the drop-down with the data context's datasources, and
' LoadEntityStructure preselects the action's current one by id. ValidateFormData blocks the form
' until something is selected, and SaveEntityStructure turns the selected id back into a
' datasource object.
Imports QuabeTor.Designer.Data
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
Friend Class ReloadDatasourceActionForm
    Inherits EntityForm

    '+-----------------------------------------------------------------------+
    '| Properties                                                            |
    '+-----------------------------------------------------------------------+
    Protected Overrides ReadOnly Property EntityStructureType As Type
        Get
            Return GetType(ReloadDatasourceActionStructure)
        End Get
    End Property
    Protected Shadows Property Entity As ReloadDatasourceActionStructure
        Get
            Return MyBase.Entity
        End Get
        Set(value As ReloadDatasourceActionStructure)
            MyBase.Entity = value
        End Set
    End Property

    '+-----------------------------------------------------------------------+
    '| Constructors                                                          |
    '+-----------------------------------------------------------------------+
    Friend Sub New()
        Me.InitializeComponent()
        Me.Initialize()
    End Sub

    '+-----------------------------------------------------------------------+
    '| Methods                                                               |
    '+-----------------------------------------------------------------------+
    Friend Overrides Sub Initialize()
        Me.Width = Me.DpiContext.Scale(500)
        Me.Height = Me.DpiContext.Scale(130)
        Me.CenterToParent()
        Me.Text = RuntimeContext.Localize("[@Designer.Ui.ReloadDatasourceActionForm.Title@]")
        DatasourceLbl.Text = RuntimeContext.Localize("[@Designer.Ui.ReloadDatasourceActionForm.DatasourceField.Title@]:")
        MyBase.Initialize()

    End Sub
    Friend Overrides Sub PerformLayouting()
        MyBase.PerformLayouting()

        With DatasourceFld
            .Width = Me.DpiContext.Scale(340)
            .Height = Me.DpiContext.Scale(27)
            ' Right-aligns the drop-down with the cancel button. The top offset is the gap between
            ' the cancel button's bottom and the client area's bottom, and the label reuses that
            ' gap as its left margin.
            .Left = CancelBtn.Right - .Width
            .Top = Me.ClientRectangle.Height - CancelBtn.Bottom
            .PerformLayouting()
        End With


        With DatasourceLbl
            .Left = Me.ClientRectangle.Height - CancelBtn.Bottom
            .Top = DatasourceFld.Top + Me.DpiContext.Scale(4)
        End With

    End Sub
    Protected Overrides Sub LoadSupportingData()
        ' The datasource list is read under the data context lock. Each item shows the name and
        ' carries the Id, the value that LoadEntityStructure sets and SaveEntityStructure reads
        ' back.
        Using DataContext.CreateLock
            With Me.DatasourceFld
                .ClearItems

                For Each qDatasource In From q In DataContext.Datasources Order By q.Name
                    .AddItem(New DropDownItem(qDatasource.Name, qDatasource.Id))
                Next
            End With
        End Using

    End Sub
    Protected Overrides Function ValidateFormData() As Boolean
        If Not(Me.DatasourceFld.HasSelection) Then
            MessageBox.Show(RuntimeContext.Localize("[@Designer.Ui.ReloadDatasourceActionForm.ValidationMessage.SelectDatasource@]"), RuntimeContext.Localize("[@Designer.Phrase.Validation.ValidationError@]"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return false
        End If

        Return true

    End Function
    Protected Overrides Sub LoadEntityStructure()
        ' When the action has no datasource, the drop-down keeps no selection, so ValidateFormData
        ' rejects the form until one is picked.
        If Entity.Datasource isnot Nothing Then
            Me.DatasourceFld.Value = Entity.Datasource.Id
        End If
    End Sub
    Protected Overrides Sub SaveEntityStructure()
        ' Reads the selected value as the Guid id stored by LoadSupportingData and looks that
        ' datasource up in the data context.
        Entity.Datasource = DataContext.GetDatasource(Me.DatasourceFld.GetValueAs(Of Guid))
    End Sub

End Class
End Namespace
