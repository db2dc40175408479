' Edits chart graphic-extraction parameters through a mode drop-down, a sub-chart ID field and a
' custom grid field. LoadSupportingData fills the drop-down with the three modes, UpdateUi shows
' only the field the chosen mode uses, and Value converts between the fields and a parameters
' structure. Reading Value keeps only the selected mode's data, while setting it fills all three
' fields. Because of this, input for another mode survives mode switches in the editor until Value
' is read.
Imports QuabeTor.Designer.Runtime
Imports QuabeTor.Interop

Namespace Ui

Partial Friend Class TrueChartGraphicExtractionParametersPropertyGridEditor

#Region "Value"

    Friend Property Value As TrueChartGraphicExtractionParametersStructure
        Get
            ' Get value →
            Dim parameters As New TrueChartGraphicExtractionParametersStructure()
            parameters.ExtractionMode = Me.ExtractionModeFld.GetValueAs(Of TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode)()
            ' Each listed mode keeps only its own data. For example, ExtractSubChart copies the ID
            ' and empties GridRows, so no stale grid is carried along. An unlisted mode leaves the
            ' new structure's defaults untouched.
            Select Case parameters.ExtractionMode
                Case TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractFullChart
                    parameters.SubChartId = String.Empty
                    parameters.GridRows.Clear()
                Case TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractSubChart
                    parameters.SubChartId = Me.SubChartIdFld.Value
                    parameters.GridRows.Clear()
                Case TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractCustomSubChartGrid
                    parameters.SubChartId = String.Empty
                    parameters.GridRows.ReplaceAll(Me.CustomGridFld.Value)
                Case Else
            End Select
            Return parameters
            ' Get value ←
        End Get
        Set(ByVal value As TrueChartGraphicExtractionParametersStructure)
            ' Set value →
            If (value Is Nothing) Then value = New TrueChartGraphicExtractionParametersStructure()
            ' All three fields are filled regardless of the mode, so the hidden ones still hold
            ' their values if the user switches modes.
            Me.ExtractionModeFld.Value = value.ExtractionMode
            Me.SubChartIdFld.Value = value.SubChartId
            Me.CustomGridFld.Value = value.GridRows
            ' Set value ←
        End Set
    End Property

#End Region

    Friend Overrides Sub LoadSupportingData()
        MyBase.LoadSupportingData()
        ' Load supporting data →
        With Me.ExtractionModeFld
            ' Cleared first so repeated loads do not stack duplicate entries. Each item pairs a
            ' localized caption with the enum value that GetValueAs reads back.
            .ClearItems()
            .AddItems(New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractFullChart@]"), TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractFullChart),
                      New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractSubChart@]"), TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractSubChart),
                      New DropDownItem(RuntimeContext.Localize("[@Designer.Enum.TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractCustomSubChartGrid@]"), TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractCustomSubChartGrid))
        End With
        ' Load supporting data ←
    End Sub

    Friend Overrides Sub UpdateUi()
        MyBase.UpdateUi()
        ' Update UI →
        Select Case Me.ExtractionModeFld.GetValueAs(Of TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode)()
            Case TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractFullChart
                Me.SubChartIdFld.Visible = False
                Me.CustomGridFld.Visible = False
            Case TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractSubChart
                Me.SubChartIdFld.Visible = True
                Me.CustomGridFld.Visible = False
            Case TrueChartGraphicExtractionParametersStructure.TrueChartGraphicExtractionMode.ExtractCustomSubChartGrid
                Me.SubChartIdFld.Visible = False
                Me.CustomGridFld.Visible = True
            Case Else
        End Select
        ' Update UI ←
    End Sub

End Class

End Namespace
