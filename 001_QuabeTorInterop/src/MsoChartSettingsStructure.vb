' Holds the chart options that the Excel, PowerPoint and Word data table export settings refer to.
' These are the title, the minimum, maximum and line color of the primary and secondary axes, and
' the series line and fill colors. All of them are expressions that start as Nothing, plus one
' flag that starts False.
Imports Newtonsoft.Json

Public Class MsoChartSettingsStructure
    Inherits EntityStructure

    <InteropStructureProperty(False)> _
    Public Property Title() As ExpressionStructure = Nothing

    <InteropStructureProperty(False)> _
    Public Property PrimaryAxisMinValue() As ExpressionStructure = Nothing

    <InteropStructureProperty(False)> _
    Public Property PrimaryAxisMaxValue() As ExpressionStructure = Nothing

    <InteropStructureProperty(False)> _
    Public Property PrimaryAxisLineColor() As ExpressionStructure = Nothing

    <InteropStructureProperty(False)> _
    Public Property SecondaryAxisMinValue() As ExpressionStructure = Nothing

    <InteropStructureProperty(False)> _
    Public Property SecondaryAxisMaxValue() As ExpressionStructure = Nothing

    <InteropStructureProperty(False)> _
    Public Property SecondaryAxisLineColor() As ExpressionStructure = Nothing


    <InteropStructureProperty(False)> _
    Public Property SeriesLineColors() As ExpressionStructure = Nothing

    <InteropStructureProperty(False)> _
    Public Property SeriesFillColors() As ExpressionStructure = Nothing

    ''' <summary>
    ''' This is the only plain value here; every other setting is an expression left as Nothing
    ''' until assigned.
    ''' </summary>
    <InteropStructureProperty(False)> _
    Public Property TransformSecondColumnToSeries() As Boolean = False

End Class
