' Edits the report-element exclusion settings of a PowerPoint visualization by mapping a behavior
' drop-down and a replacement-text field to and from a settings structure. LoadSupportingData
' offers four behaviors through SetAvailableBehaviors. Because that method is Friend, the offered
' list can be replaced after loading while the current selection is kept where possible.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Designer.Data
Imports QuabeTor.Interop

Namespace Ui
    Partial Class MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsPropertyGridEditor
        Public Sub New()
            Me.InitializeComponent()
        End Sub

        Friend Overloads Property Value As MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsStructure
            Get
                Dim vResult As New MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsStructure() With
                    {
                        .ExclusionBehavior = Me.ExclusionBehaviorFld.Value
                    }
                vResult.ReplacementText = Me.ReplacementTextFld.Value

                Return vResult
            End Get
            Set(Value As MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsStructure)
                ' A Nothing value sets both fields from a default structure.
                If Value Is Nothing Then Value = New MicrosoftPowerPointReportVisualizationReportElementExclusionSettingsStructure()

                Me.ExclusionBehaviorFld.Value = Value.ExclusionBehavior
                Me.ReplacementTextFld.Value = Value.ReplacementText
            End Set
        End Property

        Friend Overrides Sub LoadSupportingData()
            MyBase.LoadSupportingData()
            Me.SetAvailableBehaviors(MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeElement, MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeSlide, MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeChart, MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeParentTable)
        End Sub

        Friend Sub SetAvailableBehaviors(ParamArray pBehaviors As MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior())
            Using Me.Grid.CreateDataLoadingContext()
                With Me.ExclusionBehaviorFld
                    ' The current selection is remembered before the items are cleared. After the
                    ' loading context ends, RestoreSelectionOrFirst restores it or selects the
                    ' first entry.
                    .RememberSelection()
                    .ClearItems()

                    ' Entries are sorted by enum value, not by argument order, so passing
                    ' ExcludeChart before ExcludeElement still lists them in enum order. Duplicate
                    ' arguments are not removed, and each one adds its own entry.
                    For Each qBehavior In (From qBehavior1 In pBehaviors Order By qBehavior1)
                        ' The localization key is built from the member name; for example,
                        ' ExcludeSlide gives
                        ' [@Designer.Enum.MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior.ExcludeSlide@].
                        .AddItems(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.MicrosoftPowerPointReportVisualizationReportElementExclusionBehavior." &
                                                                           qBehavior.ToString() &
                                                                           "@]"), qBehavior))
                    Next

                End With
            End Using

            Me.ExclusionBehaviorFld.RestoreSelectionOrFirst()
        End Sub

    End Class
End Namespace
