' Edits a Word data-table export settings record through a stacked property grid, with one child
' editor for each setting. Setting Value copies every setting into its editor, and reading Value
' builds a fresh record from the editors. LoadSupportingData fills the two drop-downs with
' localized enum choices. UpdateUi shows only the editors that apply to the chosen insertion mode,
' and it runs again each time that mode is committed.
Imports QuabeTor.Interop
Imports QuabeTor.Designer.Runtime

Namespace Ui
Partial Friend Class MicrosoftWordDataTableExportSettingsPropertyGridEditor
    Inherits StackedPropertyGridEditor
    ''' <summary>
    ''' The getter returns a new record on each read, so changing the returned object does not reach
    ''' the editors until it is assigned back.
    ''' </summary>
    Friend Property Value As MicrosoftWordDataTableExportSettingsStructure
        Get
            Dim Result As New MicrosoftWordDataTableExportSettingsStructure
            With Result
                .InsertionMode = InsertionModeFld.Value
                ' Chart settings are kept only for FillMsoChart. In the other modes they become
                ' Nothing, even though the setter always fills the chart editor and it may still
                ' hold a value from an earlier mode.
                If .InsertionMode = MicrosoftWordDocumentDataTableInsertionMode.FillMsoChart Then
                    .MsoChartSettings = MsoChartSettingsFld.Value
                Else
                    .MsoChartSettings = Nothing
                End If
                .KeepRowsOnSamePage = KeepRowsOnSamePageFld.Value
                .FitToAvailableWidth = FitToAvailableWidthFld.Value
                .RepeatHeaderRowsOnPageBreak = RepeatHeaderRowsOnPageBreakFld.Value
                .ExistingTableInsertionMode = ExistingTableInsertionModeFld.Value
                .InterpretTextAsHtml = InterpretTextAsHtmlFld.Value
            End With
            Return Result
        End Get
        Set(value As MicrosoftWordDataTableExportSettingsStructure)
            ' A Nothing input is replaced by a default record, so every editor is reset to that
            ' record's values instead of failing on the With block.
            If value Is Nothing Then value = New MicrosoftWordDataTableExportSettingsStructure()
            With value
                InsertionModeFld.Value = .InsertionMode
                ' This value is copied whatever the mode is, and the getter filters it out again.
                MsoChartSettingsFld.Value = .MsoChartSettings
                KeepRowsOnSamePageFld.Value = .KeepRowsOnSamePage
                FitToAvailableWidthFld.Value = .FitToAvailableWidth
                RepeatHeaderRowsOnPageBreakFld.Value = .RepeatHeaderRowsOnPageBreak
                ExistingTableInsertionModeFld.Value = .ExistingTableInsertionMode
                InterpretTextAsHtmlFld.Value = .InterpretTextAsHtml
            End With
        End Set
    End Property
    Public Sub New()
        InitializeComponent()
    End Sub
    Friend Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData()
        With InsertionModeFld
            ' The items are cleared before they are added, so loading the data more than once does
            ' not duplicate the choices.
            .ClearItems()
            .AddItems( _
                New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftWordDocumentDataTableInsertionMode.CreateNewTable@]"), MicrosoftWordDocumentDataTableInsertionMode.CreateNewTable), _
                New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftWordDocumentDataTableInsertionMode.WriteIntoExistingTable@]"), MicrosoftWordDocumentDataTableInsertionMode.WriteIntoExistingTable), _
                New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftWordDocumentDataTableInsertionMode.FillMsoChart@]"), MicrosoftWordDocumentDataTableInsertionMode.FillMsoChart) _
            )
            ' Selecting the first item makes CreateNewTable the starting mode, so UpdateUi has a
            ' matching case before any Value is assigned.
            .SelectFirst()
        End With
        With ExistingTableInsertionModeFld
            .ClearItems()
            .AddItems( _
                New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftWordDocumentDataTableExistingTableInsertionMode.Overwrite@]"), MicrosoftWordDocumentDataTableExistingTableInsertionMode.Overwrite), _
                New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftWordDocumentDataTableExistingTableInsertionMode.InsertRows@]"), MicrosoftWordDocumentDataTableExistingTableInsertionMode.InsertRows) _
            )
            .SelectFirst()
        End With
    End Sub

    Friend Overrides Sub UpdateUi()
        ' Visibility changes run inside the grid's update context, which ends when the Using block
        ' is disposed.
        Using Grid.CreateUpdateContext
            MyBase.UpdateUi()
            ' For example, WriteIntoExistingTable shows every editor except chart settings, while
            ' FillMsoChart shows only chart settings. A value outside these three cases leaves
            ' visibility as it was.
            Select Case InsertionModeFld.Value
                Case MicrosoftWordDocumentDataTableInsertionMode.CreateNewTable
                    KeepRowsOnSamePageFld.Visible = True
                    FitToAvailableWidthFld.Visible = True
                    RepeatHeaderRowsOnPageBreakFld.Visible = True
                    ExistingTableInsertionModeFld.Visible = False
                    MsoChartSettingsFld.Visible = False
                    InterpretTextAsHtmlFld.Visible = True
                Case MicrosoftWordDocumentDataTableInsertionMode.WriteIntoExistingTable
                    KeepRowsOnSamePageFld.Visible = True
                    FitToAvailableWidthFld.Visible = True
                    RepeatHeaderRowsOnPageBreakFld.Visible = True
                    ExistingTableInsertionModeFld.Visible = True
                    MsoChartSettingsFld.Visible = False
                    InterpretTextAsHtmlFld.Visible = True
                Case MicrosoftWordDocumentDataTableInsertionMode.FillMsoChart
                    KeepRowsOnSamePageFld.Visible = False
                    FitToAvailableWidthFld.Visible = False
                    RepeatHeaderRowsOnPageBreakFld.Visible = False
                    ExistingTableInsertionModeFld.Visible = False
                    MsoChartSettingsFld.Visible = True
                    InterpretTextAsHtmlFld.Visible = False
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' Only a committed change of insertion mode changes which editors are shown, so only this
    ''' editor calls UpdateUi.
    ''' </summary>
    Private Sub InsertionModeFld_ValueCommitted(pEditor As PropertyGridEditor) Handles InsertionModeFld.ValueCommitted
        UpdateUi()
    End Sub

End Class
End Namespace
