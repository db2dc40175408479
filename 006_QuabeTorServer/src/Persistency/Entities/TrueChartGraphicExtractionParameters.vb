' Extraction parameters that choose which part of a chart graphic to extract: the whole chart, one
' sub-chart by id, or a custom grid of sub-charts stored as child row entities.
' GetExtractionParameters turns the chosen mode into a single query-parameter string and passes it
' on as one named value.
Imports QuabeTor.Server.Persistency.Model

Namespace Persistency.Entities
  Friend Class TrueChartGraphicExtractionParameters
    Inherits DatasourceObjectExtractionParameters

    Friend Enum TrueChartGraphicExtractionMode As Byte
      ExtractFullChart = 0
      ExtractSubChart = 1
      ExtractCustomSubChartGrid = 2
    End Enum

#Region "Properties"

#Region "Persisted"

#Region "ExtractionMode"
    <EntityProperty()>
    Friend Property ExtractionMode As TrueChartGraphicExtractionMode = TrueChartGraphicExtractionMode.ExtractFullChart
#End Region

#Region "SubChartId"
    <EntityProperty()>
    Friend Property SubChartId As String = String.Empty
#End Region

#Region "GridRows"
    ''' <summary>
    ''' Created once and exposed read-only, so callers change the list's contents rather than
    ''' replace it. It is marked as a child entity list.
    ''' </summary>
    Private _GridRows As New EntityList(Of TrueChartGraphicExtractionParametersGridRow)
    <ChildEntityList()>
    Friend ReadOnly Property GridRows As EntityList(Of TrueChartGraphicExtractionParametersGridRow)
      Get
        Return _GridRows
      End Get
    End Property
#End Region

#End Region

#Region "Not Persisted"

#End Region

#End Region

    Friend Overrides Function GetExtractionParameters() As IEnumerable(Of Data.NamedValue)
      Dim lQueryParametersText As String = String.Empty

      Dim lResult As New List(Of Data.NamedValue)

      ' An ExtractionMode outside the three members matches no case, and the result list comes
      ' back empty.
      Select Case ExtractionMode
        Case TrueChartGraphicExtractionMode.ExtractFullChart
          ' The full chart gets an empty query string, so nothing is appended.
          lResult.Add(New Data.NamedValue("TrueChart_QueryParameters", New Server.Collections.ObjectList(String.Empty)))

        Case TrueChartGraphicExtractionMode.ExtractSubChart
          lResult.Add(New Data.NamedValue("TrueChart_QueryParameters", New Server.Collections.ObjectList("&truechart=" & SubChartId)))

        Case TrueChartGraphicExtractionMode.ExtractCustomSubChartGrid
          ' Rows are joined with "|" and the cells in a row with ";", and an empty cell is written
          ' as "empty". Example: rows [A, empty] and [B] give "&truechart=A;empty|B".
          lQueryParametersText = String.Empty

          For lRowIndex = 0 To GridRows.Count - 1
            If lRowIndex > 0 Then
              lQueryParametersText &= "|"
            End If

            For lCellIndex = 0 To GridRows(lRowIndex).Cells.Count - 1
              If lCellIndex > 0 Then
                lQueryParametersText &= ";"
              End If

              With GridRows(lRowIndex).Cells(lCellIndex)
                If Not .IsEmpty Then
                  lQueryParametersText &= .SubChartId
                Else
                  lQueryParametersText &= "empty"
                End If
              End With
            Next
          Next

          ' With no grid rows, the value is just "&truechart=" with nothing after it.
          lResult.Add(New Data.NamedValue("TrueChart_QueryParameters", New Server.Collections.ObjectList("&truechart=" & lQueryParametersText)))
      End Select

      Return lResult
    End Function

  End Class
End Namespace
