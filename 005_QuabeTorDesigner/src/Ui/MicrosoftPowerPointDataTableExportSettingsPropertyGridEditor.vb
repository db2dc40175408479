' Edits PowerPoint data-table export settings in a property grid by mapping a settings structure
' onto three fields: an insertion-mode drop-down, chart settings, and an existing-table mode
' drop-down. LoadSupportingData fills both drop-downs with localized entries and selects the first
' entry in each. Value reads or writes the structure, and UpdateUi shows only the field that
' applies to the chosen insertion mode. Committing a new insertion mode calls UpdateUi, so the
' visible fields follow the selection.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop

Namespace Ui
    Partial Class MicrosoftPowerPointDataTableExportSettingsPropertyGridEditor

        Public Sub New()
            Me.InitializeComponent()
        End Sub

        Friend Overloads Property Value As MicrosoftPowerPointDataTableExportSettingsStructure
            Get
                ' A new structure is built on every read, so changes made to a returned instance
                ' do not reach the fields.
                Dim vResult As New MicrosoftPowerPointDataTableExportSettingsStructure()
                With vResult
                    .InsertionMode = CType(Me.InsertionModeFld.Value, MicrosoftPowerPointPresentationDataTableInsertionMode)

                    ' Chart settings are kept only for FillMsoChart. With CreateNewTable or
                    ' WriteIntoExistingTable the result carries Nothing, even if the hidden chart
                    ' field still holds a value.
                    If .InsertionMode = MicrosoftPowerPointPresentationDataTableInsertionMode.FillMsoChart Then
                        .MsoChartSettings = Me.MsoChartSettingsFld.Value
                    Else
                        .MsoChartSettings = Nothing
                    End If

                    ' The existing-table mode is copied for every insertion mode, including the
                    ' modes that hide its field.
                    .ExistingTableInsertionMode = CType(Me.ExistingTableInsertionModeFld.Value, MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode)
                End With

                Return vResult
            End Get
            Set(Value As MicrosoftPowerPointDataTableExportSettingsStructure)
                ' A Nothing value is replaced by a default structure, so the fields are reset
                ' rather than left as they were.
                If Value Is Nothing Then Value = New MicrosoftPowerPointDataTableExportSettingsStructure()

                With Value
                    Me.InsertionModeFld.Value = .InsertionMode

                    Me.MsoChartSettingsFld.Value = .MsoChartSettings

                    Me.ExistingTableInsertionModeFld.Value = .ExistingTableInsertionMode
                End With
            End Set
        End Property

        Friend Overrides Sub LoadSupportingData()
            MyBase.LoadSupportingData()

            With Me.InsertionModeFld
                .ClearItems()
                ' Each entry's label comes from a localization key named after the enum member.
                ' Its value is the member itself, which the Value getter casts back to the enum.
                .AddItems(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftPowerPointPresentationDataTableInsertionMode.CreateNewTable@]"),
                                           MicrosoftPowerPointPresentationDataTableInsertionMode.CreateNewTable),
                          New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftPowerPointPresentationDataTableInsertionMode.WriteIntoExistingTable@]"),
                                           MicrosoftPowerPointPresentationDataTableInsertionMode.WriteIntoExistingTable),
                          New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftPowerPointPresentationDataTableInsertionMode.FillMsoChart@]"),
                                           MicrosoftPowerPointPresentationDataTableInsertionMode.FillMsoChart))
                ' Selecting the first entry makes CreateNewTable the starting mode until a Value
                ' is assigned.
                .SelectFirst()
            End With

            With Me.ExistingTableInsertionModeFld
                .ClearItems()
                .AddItems(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode.Overwrite@]"),
                                           MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode.Overwrite),
                          New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode.InsertRows@]"),
                                           MicrosoftPowerPointPresentationDataTableExistingTableInsertionMode.InsertRows))
                .SelectFirst()
            End With
        End Sub

        Friend Overrides Sub UpdateUi()
            ' The visibility changes are made inside one grid update context so that they are
            ' applied together.
            Using Me.Grid.CreateUpdateContext()
                MyBase.UpdateUi()

                ' Each mode shows at most one dependent field: WriteIntoExistingTable shows the
                ' existing-table mode, FillMsoChart shows the chart settings, and CreateNewTable
                ' shows neither.
                Select Case Me.InsertionModeFld.Value
                    Case MicrosoftPowerPointPresentationDataTableInsertionMode.CreateNewTable
                        Me.ExistingTableInsertionModeFld.Visible = False
                        Me.MsoChartSettingsFld.Visible = False

                    Case MicrosoftPowerPointPresentationDataTableInsertionMode.WriteIntoExistingTable
                        Me.ExistingTableInsertionModeFld.Visible = True
                        Me.MsoChartSettingsFld.Visible = False

                    Case MicrosoftPowerPointPresentationDataTableInsertionMode.FillMsoChart
                        Me.ExistingTableInsertionModeFld.Visible = False
                        Me.MsoChartSettingsFld.Visible = True

                End Select
            End Using
        End Sub

        Private Sub InsertionModeFld_ValueCommitted(pEditor As PropertyGridEditor) Handles InsertionModeFld.ValueCommitted
            Me.UpdateUi()
        End Sub
    End Class
End Namespace
