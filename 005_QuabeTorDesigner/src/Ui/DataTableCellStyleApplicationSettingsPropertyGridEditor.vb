' Edits how a data table cell style is applied, using three property-grid fields: an application
' mode, a global style chosen from a drop-down, and a custom style edited in a dialog. Initialize
' subscribes ReloadGlobalStyles to data-context updates so the drop-down follows the shared global
' styles. The Value setter loads a settings structure into the three fields.
Imports System.ComponentModel
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop

Namespace Ui
Friend Class DataTableCellStyleApplicationSettingsPropertyGridEditor
#Region "Base Class Member Overrides"

    Friend Overrides Sub Initialize(pGrid As PropertyGrid)
        MyBase.Initialize(pGrid)

        ' After this, each supporting-data update rebuilds the global style drop-down.
        DataContext.RegisterSupportingDataUpdatedCallbackRecipient(AddressOf ReloadGlobalStyles)
    End Sub

#End Region

#Region "Shared Events"

#End Region

#Region "Shared Methods"

#End Region

#Region "Events"

#End Region

#Region "Methods"


    Private Sub ReloadGlobalStyles()
        ' The list is rebuilt while the data context lock is held. The selection is remembered
        ' before clearing, the styles are re-added sorted by name, and then the selection is
        ' restored, falling back to the first item.
        Using DataContext.CreateLock()
            With GlobalStyleFld
                .RememberSelection()

                Call .ClearItems()

                For Each Style As GlobalStyleStructure In (From qStyle As GlobalStyleStructure In DataContext.GlobalStyles Select qStyle Order By qStyle.Name)
                    Call .AddItems(New DropDownItem(Style.Name, Style))
                Next

                Call .RestoreSelectionOrFirst()
            End With
        End Using
    End Sub

    Private Sub ApplicationModeFld_ValueCommitted(pEditor As PropertyGridEditor) Handles ApplicationModeFld.ValueCommitted
        Call UpdateUi()
    End Sub

    Private Sub EditCustomStyleEdt_ButtonClicked() Handles EditCustomStyleEdt.ButtonClicked
        Dim Form As New DataTableCellStyleForm(False)
        Dim Result As DialogResult
        Dim CustomStyle As GlobalDataTableCellStyleStructure = Nothing
        Dim FieldValidated As Boolean
        Dim Value As DataTableCellStyleStructure

        ' With no custom style yet, the dialog opens empty; otherwise the current style is wrapped
        ' in a global style structure so the form can edit it.
        If EditCustomStyleEdt.Value Is Nothing Then
            Result = Form.ShowDialog()

            FieldValidated = (Result = DialogResult.OK)
        Else
            CustomStyle = New GlobalDataTableCellStyleStructure With {.Style = EditCustomStyleEdt.Value}

            Result = Form.ShowDialog(CustomStyle)

            FieldValidated = (Result = DialogResult.OK)
        End If

        ' Only an OK result overwrites the field, so cancelling keeps the previous style; the form
        ' is disposed either way.
        If FieldValidated Then
            Value = Form.Entity.CastAs(Of GlobalDataTableCellStyleStructure).Style

            EditCustomStyleEdt.Value = Value
        End If

        Call Form.Dispose()
    End Sub

    Friend WriteOnly Property Value As DataTableCellStyleApplicationSettingsStructure
        Set(value As DataTableCellStyleApplicationSettingsStructure)
            ' A Nothing argument becomes a default settings instance, so the fields are still
            ' reset.
            Value = If(value, New DataTableCellStyleApplicationSettingsStructure)

            With Value
                ApplicationModeFld.Value = .ApplicationMode
                EditCustomStyleEdt.Value = .CustomStyle
                GlobalStyleFld.Value = .GlobalStyle
            End With
        End Set
    End Property

    <Browsable(True)>
    Public Property Title As String
        Get
            Return ApplicationModeFld.Title
        End Get
        Set(value As String)
            ApplicationModeFld.Title = value
        End Set
    End Property

#End Region

End Class
End Namespace
