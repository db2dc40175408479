' Edits exclusion settings, a replacement text and an exclusion behavior, through two grid fields.
' Reading Value builds a fresh structure from the fields, and assigning it copies back into them.
' LoadSupportingData fills the behavior dropdown with three behaviors, and SetAvailableBehaviors
' can later swap in another set while keeping the current choice where it is still offered.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui
    Partial Class MicrosoftWordReportVisualizationReportElementExclusionSettingsPropertyGridEditor

#Region "CTor - Dtor"

        Public Sub New()

            InitializeComponent()

        End Sub

#End Region

#Region "Properties"

        Friend Property Value As MicrosoftWordReportVisualizationReportElementExclusionSettingsStructure
            Get

                ' Each read returns a new instance, so editing the result changes nothing until it
                ' is assigned back.
                Return New MicrosoftWordReportVisualizationReportElementExclusionSettingsStructure() With {
                    .ReplacementText = ReplacementTextFld.Value,
                    .ExclusionBehavior = ExclusionBehaviorFld.Value
                }

            End Get
            Set(value As MicrosoftWordReportVisualizationReportElementExclusionSettingsStructure)

                ' Nothing is replaced by a default structure, so the fields are reset instead of
                ' failing.
                value = If(value, New MicrosoftWordReportVisualizationReportElementExclusionSettingsStructure())

                ExclusionBehaviorFld.Value = value.ExclusionBehavior
                ReplacementTextFld.Value = value.ReplacementText

            End Set
        End Property

#End Region

#Region "Methods"

        Friend Overrides Sub LoadSupportingData()

            MyBase.LoadSupportingData()
            SetAvailableBehaviors(MicrosoftWordReportVisualizationReportElementExclusionBehavior.ExcludeElement, MicrosoftWordReportVisualizationReportElementExclusionBehavior.ExcludeChart, MicrosoftWordReportVisualizationReportElementExclusionBehavior.ExcludeParentTable)

        End Sub

        Friend Sub SetAvailableBehaviors(ParamArray pBehaviors() As MicrosoftWordReportVisualizationReportElementExclusionBehavior)

            Using Grid.CreateDataLoadingContext

                With ExclusionBehaviorFld

                    ' Remembered before clearing so the later restore can reselect it if still
                    ' offered, else the first item.
                    .RememberSelection()
                    .ClearItems()

                    ' Items follow enum value order, not argument order, and a repeated argument
                    ' yields a repeated item.
                    For Each behavior In From qBehavior In pBehaviors Select qBehavior Order By qBehavior

                        .AddItems(
                            New DropDownItem(
                                RuntimeContext.Localize(
                                    "[@Designer.Enum.MicrosoftWordReportVisualizationReportElementExclusionBehavior." & behavior.ToString & "@]"),
                                behavior
                            )
                        )
                    Next

                End With

            End Using

            ' Select first
            ExclusionBehaviorFld.RestoreSelectionOrFirst()

        End Sub

#End Region

    End Class
End Namespace
