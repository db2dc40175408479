' Maps the sub-chart ID between a TrueChartDataTableExtractionParametersStructure and the
' SubChartIdFld field, building a new structure on every read.
Imports QuabeTor.Interop

Namespace Ui

Partial Friend Class TrueChartDataTableExtractionParametersPropertyGridEditor

#Region "Value"

    Friend Property Value As TrueChartDataTableExtractionParametersStructure
        Get
            ' Get value →
            Dim parameters As New TrueChartDataTableExtractionParametersStructure()
            parameters.SubChartId = Me.SubChartIdFld.Value
            Return parameters
            ' Get value ←
        End Get
        Set(ByVal value As TrueChartDataTableExtractionParametersStructure)
            ' Set value →
            If (value Is Nothing) Then value = New TrueChartDataTableExtractionParametersStructure()
            ' A Nothing value is first replaced by a new default structure, so the field is reset
            ' instead of being left unchanged.
            Me.SubChartIdFld.Value = value.SubChartId
            ' Set value ←
        End Set
    End Property

#End Region

End Class

End Namespace
