' Converts between a chart settings object and the editor's input fields, one field per setting.
' Reading Value gathers the fields' current values into a new object, and assigning Value writes
' each setting into its field.
Namespace Ui
Partial Class MsoChartSettingsPropertyGridEditor

    ''' <summary>
    ''' Value is the only link between the fields and a settings object, so a new setting must be
    ''' added to both the getter and the setter.
    ''' </summary>
    Friend Property Value As QuabeTor.Interop.MsoChartSettingsStructure
        Get
            ' Each read builds a new object, so changes to a returned instance reach the fields
            ' only when it is assigned back through Set.
            Return New QuabeTor.Interop.MsoChartSettingsStructure() With
                {
                    .Title = Me.TitleFld.Value,
                    .PrimaryAxisMinValue = Me.PrimaryAxisMinValueFld.Value,
                    .PrimaryAxisMaxValue = Me.PrimaryAxisMaxValueFld.Value,
                    .PrimaryAxisLineColor = Me.PrimaryAxisLineColorFld.Value,
                    .SecondaryAxisMinValue = Me.SecondaryAxisMinValueFld.Value,
                    .SecondaryAxisMaxValue = Me.SecondaryAxisMaxValueFld.Value,
                    .SecondaryAxisLineColor = Me.SecondaryAxisLineColorFld.Value,
                    .SeriesLineColors = Me.SeriesLineColorsFld.Value,
                    .SeriesFillColors = Me.SeriesFillColorsFld.Value,
            .TransformSecondColumnToSeries = Me.TransformSecondColumnToSeriesFld.Value}

        End Get
        Set(value As QuabeTor.Interop.MsoChartSettingsStructure)
            ' Assigning Nothing resets every field to a newly constructed object's defaults
            ' instead of failing on member access.
            value = If(value Is Nothing, New QuabeTor.Interop.MsoChartSettingsStructure(), value)
            Me.TitleFld.Value = value.Title
            Me.PrimaryAxisMinValueFld.Value = value.PrimaryAxisMinValue
            Me.PrimaryAxisMaxValueFld.Value = value.PrimaryAxisMaxValue
            Me.PrimaryAxisLineColorFld.Value = value.PrimaryAxisLineColor

            Me.SecondaryAxisMinValueFld.Value = value.SecondaryAxisMinValue
            Me.SecondaryAxisMaxValueFld.Value = value.SecondaryAxisMaxValue
            Me.SecondaryAxisLineColorFld.Value = value.SecondaryAxisLineColor

            Me.SeriesLineColorsFld.Value = value.SeriesLineColors
            Me.SeriesFillColorsFld.Value = value.SeriesFillColors

            Me.TransformSecondColumnToSeriesFld.Value = value.TransformSecondColumnToSeries
        End Set
    End Property

End Class
End Namespace
