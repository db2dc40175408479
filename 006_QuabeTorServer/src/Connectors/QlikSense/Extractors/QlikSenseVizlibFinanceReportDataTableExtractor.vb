' Converts a Vizlib finance report visualization from a Qlik Sense app into a styled server data
' table. PrepareExtraction reads expansion and indentation parameters and sets them on the
' hypercube, together with a value filter on the first left dimension. ExtractDataTableCellStyle
' styles each cell from the visualization settings and the cell's attributes, using the
' GetEffective helpers. ApplyStyles then works on the whole table: it sets header heights, applies
' per-row styles and striped backgrounds by dimension level, and may remove one header row.
' GetDimensionLevel links row styling to the hierarchy by counting left-header cells.
Imports System.Drawing
Imports QuabeTor.Server.Connectors.QlikSense.Model
Imports QuabeTor.Server.Data

Imports QsCell = QuabeTor.Server.Connectors.QlikSense.Model.QsDataTableCell
Imports QsCellType = QuabeTor.Server.Connectors.QlikSense.Model.QsDataTableCellType
Imports QsRow = QuabeTor.Server.Connectors.QlikSense.Model.QsDataTableRow

Imports CellType = QuabeTor.Server.Data.DataTableCellType
Imports VCA = QuabeTor.Server.Data.VerticalContentAlignment

Namespace Connectors.QlikSense.Extractors

  Friend Class QlikSenseVizlibFinanceReportDataTableExtractor : Inherits QlikSenseDataTableExtractor
#Region "Types"
    ''' <summary>
    ''' Holds an ordered list of structure rows for a finance report.
    ''' </summary>
    Private Class FinanceReportStructure

      Friend ReadOnly Property Rows As New List(Of FinanceReportStructureRow)

    End Class
    ''' <summary>
    ''' Pairs a table row with its index and dimension level. All three properties keep their
    ''' Nothing or MinValue defaults until the constructor sets them.
    ''' </summary>
    Private Class FinanceReportStructureRow

      Friend ReadOnly Property Row As DataTableRow = Nothing
      Friend ReadOnly Property RowIndex As Integer = Integer.MinValue
      Friend ReadOnly Property DimensionLevel As Integer = Integer.MinValue

      Friend Sub New(pRow As DataTableRow, pRowIndex As Integer, pDimensionLevel As Integer)

        Me.Row = pRow
        Me.RowIndex = pRowIndex
        Me.DimensionLevel = pDimensionLevel

      End Sub

    End Class
    Private Class DimensionRowGroup

      Friend ReadOnly Property Table

    End Class
#End Region
#Region "Attibutes"
    ''' <summary>
    ''' Shared by all instances. It is the fallback text colour for body cells when neither the
    ''' negative-value rule nor a colour attribute applies.
    ''' </summary>
    Private Shared _DefaultBodyTextColor As Color = Color.FromArgb(89, 89, 89) ' A sort of dim gray
#End Region
#Region "Properties"
    ''' <summary>
    ''' Narrows the base visualization to the finance report model. DirectCast throws
    ''' InvalidCastException if the base object is of another type.
    ''' </summary>
    Private ReadOnly Property Visualization As QsVizlibFinanceReport
      Get
        Return DirectCast(MyBase.Visualization, QsVizlibFinanceReport)
      End Get
    End Property
    Friend Shared ReadOnly Property DefaultBodyTextColor As Color
      Get
        Return _DefaultBodyTextColor
      End Get
    End Property
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Passes all arguments to the base extractor unchanged and adds no state of its own.
    ''' </summary>
    Friend Sub New(pAppConnector As QsAppConnector, pDatasourceObject As Persistency.Entities.DatasourceObject, pVisualization As QlikSense.Model.QsVisualization, pParameters As Data.NamedValueCollection, pSettings As Data.NamedValueCollection)

      MyBase.New(pAppConnector, pDatasourceObject, pVisualization, pParameters, pSettings)

    End Sub
#End Region
#Region "Methods"
    ''' <summary>
    ''' Calls the base preparation first, then sets the hypercube configuration before any data is
    ''' read from it.
    ''' </summary>
    Protected Overrides Sub PrepareExtraction()

      Dim vHyperCube As QsHyperCube
      Dim vIndentRows As Boolean
      Dim vExpandAllTop As Boolean
      Dim vTopExpansionLevel As Integer
      Dim vExpandAllLeft As Boolean
      Dim vLeftExpansionLevel As Integer
      Dim vCalendarLevelDimensionFilter As Func(Of QsPivotTableDimensionPosition, Integer, QsDual, Boolean)

      MyBase.PrepareExtraction()

      vHyperCube = Me.Visualization.HyperCube

      ' Each missing parameter falls back to False or 0, so by default nothing is indented or
      ' expanded.
      vIndentRows = Me.Parameters.GetFirstValueAs(Of Boolean)("IndentRows", False)
      vExpandAllTop = Me.Parameters.GetFirstValueAs(Of Boolean)("ExpandAllTopDimensions", False)
      vTopExpansionLevel = Me.Parameters.GetFirstValueAs(Of Integer)("TopDimensionExpansionLevel", 0)
      vExpandAllLeft = Me.Parameters.GetFirstValueAs(Of Boolean)("ExpandAllLeftDimensions", False)
      vLeftExpansionLevel = Me.Parameters.GetFirstValueAs(Of Integer)("LeftDimensionExpansionLevel", 0)
      ' Filters only the left dimension at index 0; every other position and index passes. A value
      ' is kept when it is numeric and the text of its number ends in "1": 20241 passes, 20242 is
      ' dropped, and a non-numeric value is dropped.
      vCalendarLevelDimensionFilter =
        Function(pPosition As QsPivotTableDimensionPosition, pRowOrColumnIndex As Integer, pValue As QsDual) As Boolean
          If pPosition = QsPivotTableDimensionPosition.Left AndAlso pRowOrColumnIndex = 0 Then
            ' Calendar level dimension 
            If Not pValue.IsNumeric OrElse pValue.Number.ToString.Last <> "1" Then
              Return False
            End If
          End If
          Return True
        End Function

      vHyperCube.ApplyConfiguration(New QsHyperCubeConfiguration(vIndentRows, vExpandAllTop, vTopExpansionLevel, vExpandAllLeft, vLeftExpansionLevel, vCalendarLevelDimensionFilter))

    End Sub
    ''' <summary>
    ''' Runs the base styling first, then overwrites font, size, colours, alignment and padding.
    ''' Whatever this method sets wins over base defaults for these properties.
    ''' </summary>
    Protected Overrides Sub ExtractDataTableCellStyle(pCell As DataTableCell, pQsCell As QsCell, pQsRow As QsRow)

      Dim vBackgroundColor As Color = Color.Empty

      MyBase.ExtractDataTableCellStyle(pCell, pQsCell, pQsRow)

      pCell.Style.FontName.SetValue(Me.Visualization.FontName)

      ' CByte throws OverflowException if the configured text size is outside 0 to 255. The same
      ' limit applies to BodyCellVerticalPadding below.
      pCell.Style.FontSize.SetValue(CByte(Me.GetEffectiveTextSize(pQsCell)))
      pCell.Style.TextColor.SetValue(Me.GetEffectiveTextColor(pQsCell))

      vBackgroundColor = Me.GetEffectiveBackgroundColor(pQsCell)
      ' An empty colour leaves the background untouched here, so striping in ApplyStyles can fill
      ' it later.
      If Not vBackgroundColor.IsEmpty Then
        pCell.Style.BackgroundColor.SetValue(vBackgroundColor)
        pCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
      End If

      pCell.Style.HorizontalContentAlignment.SetValue(Me.GetEffectiveHorizontalContentAlignment(pQsCell))
      pCell.Style.VerticalContentAlignment.SetValue(Me.GetEffectiveVerticalContentAlignment(pQsCell))

      ' Header cells get a fixed padding of 10 on top and bottom. Every other cell type uses the
      ' visualization's body padding.
      Select Case pQsCell.Type
        Case QsCellType.TopHeader, QsCellType.DataTopHeader, QsCellType.TotalsTopHeader
          pCell.Style.TopPadding.SetValue(10)
          pCell.Style.BottomPadding.SetValue(10)

        Case Else
          pCell.Style.TopPadding.SetValue(CByte(Me.Visualization.BodyCellVerticalPadding))
          pCell.Style.BottomPadding.SetValue(CByte(Me.Visualization.BodyCellVerticalPadding))

      End Select

    End Sub
    ''' <summary>
    ''' Runs on the finished table in four stages. It sets header heights, then explicit row styles
    ''' for level-1 rows, then striped or plain backgrounds per dimension level, and finally removes
    ''' a hidden header row. Each background pass only fills cells that have no applicable
    ''' background yet, so attribute colours and row-style fills from earlier stages win.
    ''' </summary>
    Protected Overrides Sub ApplyStyles(pTable As DataTable)

      ' Define temp variables.
      Dim vDataRow As DataTableRow = Nothing
      Dim vDataRows As IEnumerable(Of DataTableRow) = Nothing
      Dim vHeightString As String = String.Empty
      Dim vRowFillColor As Color = Color.Empty
      Dim vRowForeColor As Color = Color.Empty
      Dim vNewRowFillColor As Color = Color.Empty
      Dim vNewRowForeColor As Color = Color.Empty
      Dim vTopHeaderHeight As Integer = Integer.MinValue
      Dim vMeasuresColumnStyle As QsVizlibFinanceReportRowStyle = Nothing
      Dim vRowsStyle As IEnumerable(Of QsVizlibFinanceReportRowStyle) = Nothing

      vRowsStyle = Me.Visualization.GetRowStyles()
      vTopHeaderHeight = Me.Visualization.TopHeaderRowHeight

      ' Apply template styles on header rows.
      For Each vDataTableRow In pTable.GetHeaderRows()
        ' Each header row gets the same constant pixel height, taken from TopHeaderRowHeight.
        vDataTableRow.HeightType = DataTableRowHeightType.PixelsFromExpression
        vDataTableRow.HeightExpression =
          Persistency.Entities.Expression.FromConstant(vTopHeaderHeight)
      Next

      ' Apply template styles on content rows.
      For Each vDataTableRow In pTable.Rows
        ' Check the dimension level.
        If Me.GetDimensionLevel(vDataTableRow) = 1 Then
          ' This is a first dimension level row.
          ' Get the row hierarchy level from the first cell.value
          vHeightString = Me.QsDataTableCellsByDataTableCell(vDataTableRow.Cells.First).Value.Number.ToString
          ' The style index comes from the first cell's Qlik number, using the two characters that
          ' end one before the last. For 1051 the text is "1051", Substring(1, 2) is "05", and the
          ' index is 5. The number's text needs at least three characters, or Substring throws.
          vMeasuresColumnStyle = vRowsStyle(Convert.ToDouble(vHeightString.Substring(vHeightString.Length - 3, 2)))
          vRowForeColor = vMeasuresColumnStyle.TextColor
          vRowFillColor = vMeasuresColumnStyle.BackgroundColor

          For Each vCell In vDataTableRow.Cells
            vCell.Style.FontBold.SetValue(vMeasuresColumnStyle.FontBold)
            vCell.Style.FontItalic.SetValue(vMeasuresColumnStyle.FontItalic)
            vCell.Style.FontUnderlined.SetValue(vMeasuresColumnStyle.FontUnderlined)
            ' Empty colours in the row style leave the colours from ExtractDataTableCellStyle in
            ' place.
            If Not vRowForeColor.IsEmpty Then
              vCell.Style.TextColor.SetValue(vRowForeColor)
            End If
            If Not vRowFillColor.IsEmpty Then
              vCell.Style.BackgroundColor.SetValue(vRowFillColor)
              vCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
            End If
            With vCell.Style
              ' A thick border is width 2 and a thin one width 1, always solid and in the style's
              ' border colour. Any other variant string leaves the borders unchanged.
              Select Case vMeasuresColumnStyle.BorderVariant
                Case "border-thick-top"
                  .TopBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .TopBorderLineType.SetValue(LineType.SingleSolid)
                  .TopBorderWidth.SetValue(2)
                Case "border-thin-top"
                  .TopBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .TopBorderLineType.SetValue(LineType.SingleSolid)
                  .TopBorderWidth.SetValue(1)
                Case "border-thin-bottom"
                  .BottomBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .BottomBorderLineType.SetValue(LineType.SingleSolid)
                  .BottomBorderWidth.SetValue(1)
                Case "border-thick-bottom"
                  .BottomBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .BottomBorderLineType.SetValue(LineType.SingleSolid)
                  .BottomBorderWidth.SetValue(2)
                Case "border-thick-top-thick-bottom"
                  .TopBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .TopBorderLineType.SetValue(LineType.SingleSolid)
                  .TopBorderWidth.SetValue(2)
                  .BottomBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .BottomBorderLineType.SetValue(LineType.SingleSolid)
                  .BottomBorderWidth.SetValue(2)
                Case "border-thin-top-thin-bottom"
                  .TopBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .TopBorderLineType.SetValue(LineType.SingleSolid)
                  .TopBorderWidth.SetValue(1)
                  .BottomBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .BottomBorderLineType.SetValue(LineType.SingleSolid)
                  .BottomBorderWidth.SetValue(1)
                Case "border-thin-top-thick-bottom"
                  .TopBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .TopBorderLineType.SetValue(LineType.SingleSolid)
                  .TopBorderWidth.SetValue(1)
                  .BottomBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .BottomBorderLineType.SetValue(LineType.SingleSolid)
                  .BottomBorderWidth.SetValue(2)
                Case "border-thick-top-thin-bottom"
                  .TopBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .TopBorderLineType.SetValue(LineType.SingleSolid)
                  .TopBorderWidth.SetValue(2)
                  .BottomBorderColor.SetValue(vMeasuresColumnStyle.BorderColor)
                  .BottomBorderLineType.SetValue(LineType.SingleSolid)
                  .BottomBorderWidth.SetValue(1)
              End Select
            End With
          Next
        End If
      Next

      ' The three background passes below index this sequence, so a row's odd/even stripe depends
      ' on its position among all body rows, not only among rows of the same level.
      vDataRows = pTable.GetBodyRows()

      ' Set the first dimension level appearance.
      vNewRowFillColor = Me.Visualization.DefaultBodyCellBackgroundColor
      ' vRowFillColor and vRowForeColor are reused here to hold the odd and even stripe colours,
      ' not fill and text colours. Index 0 counts as the first row and takes the "odd" colour.
      vRowFillColor = Me.Visualization.StripedOddBackgroundColor
      vRowForeColor = Me.Visualization.StripedEvenBackgroundColor
      For i As Integer = 0 To vDataRows.Count - 1
        vDataRow = vDataRows(i)
        If Me.GetDimensionLevel(vDataRow) = 1 Then
          ' It is a first dimension level row.
          If Me.Visualization.HasStripedBackgroundColors Then
            If i Mod 2 = 0 Then
              vNewRowFillColor = vRowFillColor
            Else
              vNewRowFillColor = vRowForeColor
            End If
          End If
          ' With striping off, every level-1 row gets DefaultBodyCellBackgroundColor. If that
          ' colour is empty, nothing is filled.
          If Not vNewRowFillColor.IsEmpty Then
            For Each vCell In vDataRow.Cells
              If Not vCell.Style.BackgroundColor.IsApplicable() Then
                vCell.Style.BackgroundColor.SetValue(vNewRowFillColor)
                vCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
              End If
            Next
          End If
        End If
      Next

      ' Set the second dimension level appearance.
      vNewRowFillColor = Me.Visualization.ExpandedBackgroundColor
      ' Same scheme as level 1, using the expanded-row colours and the
      ' HasStripedExpandedBackgroundColors switch.
      vRowFillColor = Me.Visualization.StripedOddExpandedBackgroundColor
      vRowForeColor = Me.Visualization.StripedEvenExpandedBackgroundColor
      For i As Integer = 0 To vDataRows.Count - 1
        vDataRow = vDataRows(i)
        If Me.GetDimensionLevel(vDataRow) = 2 Then
          ' It is a second dimension level row.
          If Me.Visualization.HasStripedExpandedBackgroundColors Then
            If i Mod 2 = 0 Then
              vNewRowFillColor = vRowFillColor
            Else
              vNewRowFillColor = vRowForeColor
            End If
          End If
          If Not vNewRowFillColor.IsEmpty Then
            For Each vCell In vDataRow.Cells
              If Not vCell.Style.BackgroundColor.IsApplicable() Then
                vCell.Style.BackgroundColor.SetValue(vNewRowFillColor)
                vCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
              End If
            Next
          End If
        End If
      Next

      ' Set the deeper dimension levels appearance.
      vNewRowFillColor = Me.Visualization.ExpandedAlternativeBackgroundColor
      ' Levels 3 and deeper share the alternative expanded colours. They are still switched by
      ' HasStripedExpandedBackgroundColors, not by a separate flag.
      vRowFillColor = Me.Visualization.StripedOddExpandedAlternativeBackgroundColor
      vRowForeColor = Me.Visualization.StripedEvenExpandedAlternativeBackgroundColor
      For i As Integer = 0 To vDataRows.Count - 1
        vDataRow = vDataRows(i)
        If Me.GetDimensionLevel(vDataRow) > 2 Then
          ' It is greater than a second dimension level row.
          If Me.Visualization.HasStripedExpandedBackgroundColors Then
            If i Mod 2 = 0 Then
              vNewRowFillColor = vRowFillColor
            Else
              vNewRowFillColor = vRowForeColor
            End If
          End If
          If Not vNewRowFillColor.IsEmpty Then
            For Each vCell In vDataRow.Cells
              If Not vCell.Style.BackgroundColor.IsApplicable() Then
                vCell.Style.BackgroundColor.SetValue(vNewRowFillColor)
                vCell.Style.BackgroundPattern.SetValue(TexturePattern.Solid)
              End If
            Next
          End If
        End If
      Next

      ' "top" removes the table's first row and "bottom" removes its second, which only happens
      ' when there are at least two header rows. Any other mode keeps all rows. This runs last, so
      ' the removed row was already styled above.
      If pTable.GetHeaderRowCount > 0 Then
        Select Case Me.Visualization.TopHeaderHideMode
          Case "top"
            pTable.Rows.RemoveAt(0)
          Case "bottom"
            If pTable.GetHeaderRowCount > 1 Then
              pTable.Rows.RemoveAt(1)
            End If
        End Select
      End If

    End Sub

    ''' <summary>
    ''' Returns Nothing for cells without a measure. Otherwise it wraps the Qlik measure in the
    ''' finance report measure model.
    ''' </summary>
    Private Function GetMeasure(pCell As QsCell) As QsVizlibFinanceReportMeasure

      If pCell.Measure Is Nothing Then
        Return Nothing
      Else
        Return QsVizlibFinanceReportMeasure.FromMeasure(pCell.Measure)
      End If

    End Function
    ''' <summary>
    ''' Header cells use the measure's header colour when it is set, else the default top header
    ''' colour. Data, subtotal and total cells turn red when negative and the measure asks for it.
    ''' Otherwise they use the colour in attribute 1 when present and convertible, else the default
    ''' body colour.
    ''' </summary>
    Private Function GetEffectiveTextColor(pCell As QsCell) As Color

      Dim vColor As Color = Color.Empty

      Select Case pCell.Type
        Case QsCellType.TopHeader, QsCellType.DataTopHeader, QsCellType.TotalsTopHeader
          If pCell.Measure IsNot Nothing Then
            vColor = Me.GetMeasure(pCell).HeaderTextColor
            If Not vColor.IsEmpty Then Return vColor
          End If
          Return Me.Visualization.DefaultTopHeaderTextColor

        Case QsCellType.Data, QsCellType.SubTotal, QsCellType.Total
          ' AndAlso short-circuits, so GetMeasure is only reached for a real negative number. NaN
          ' and non-negative values skip straight to the attribute check.
          If Not Double.IsNaN(pCell.Value.Number) AndAlso pCell.Value.Number < 0 AndAlso Me.GetMeasure(pCell).ApplyRedTextColorForNegativeValues Then
            Return Color.Red
          Else
            If pCell.Attributes.Count >= 2 Then
              vColor = QsAppConnector.ConvertToColor(pCell.Attributes.GetAttribute(1))
              If Not vColor.IsEmpty Then Return vColor
            End If
            Return QlikSenseVizlibFinanceReportDataTableExtractor.DefaultBodyTextColor
          End If

        Case Else
          Return QlikSenseVizlibFinanceReportDataTableExtractor.DefaultBodyTextColor
      End Select

    End Function
    ''' <summary>
    ''' Headers always get DefaultTopHeaderBackgroundColor. Data, subtotal and total cells use the
    ''' colour in attribute 0 when present and convertible. Every other case returns Color.Empty,
    ''' which the caller treats as "set no background".
    ''' </summary>
    Private Function GetEffectiveBackgroundColor(pCell As QsCell) As Color

      Dim vColor As Color = Color.Empty

      Select Case pCell.Type
        Case QsCellType.TopHeader, QsCellType.DataTopHeader, QsCellType.TotalsTopHeader
          Return Me.Visualization.DefaultTopHeaderBackgroundColor
        Case QsCellType.Data, QsCellType.SubTotal, QsCellType.Total
          If pCell.Attributes.Count >= 1 Then
            vColor = QsAppConnector.ConvertToColor(pCell.Attributes.GetAttribute(0))
            If Not vColor.IsEmpty Then Return vColor
          End If
          Return Color.Empty
        Case Else
          Return Color.Empty
      End Select

    End Function
    ''' <summary>
    ''' Only the three top-header types use the header size. Every other cell type, including left
    ''' headers, gets the body size.
    ''' </summary>
    Private Function GetEffectiveTextSize(pCell As QsCell) As Integer

      Select Case pCell.Type
        Case QsCellType.TopHeader, QsCellType.DataTopHeader, QsCellType.TotalsTopHeader
          Return Me.Visualization.TopHeaderTextSize

        Case Else
          Return Me.Visualization.BodyCellTextSize
      End Select

    End Function
    ''' <summary>
    ''' Top headers follow the configured header alignment. Left-header cells of data, subtotal and
    ''' total rows are left-aligned. Everything else, such as values, is right-aligned.
    ''' </summary>
    Private Function GetEffectiveHorizontalContentAlignment(pCell As QsCell) As HorizontalContentAlignment

      Select Case pCell.Type
        Case QsCellType.TopHeader, QsCellType.DataTopHeader, QsCellType.TotalsTopHeader
          Return ConvertToHorizontalContentAlignment(Me.Visualization.TopHeaderTextAlignment)

        Case QsCellType.DataLeftHeader, QsCellType.SubTotalsLeftHeader, QsCellType.TotalsLeftHeader
          Return HorizontalContentAlignment.Left

        Case Else
          Return HorizontalContentAlignment.Right
      End Select

    End Function
    ''' <summary>
    ''' Only top headers follow a setting. All other cells are centred vertically.
    ''' </summary>
    Private Function GetEffectiveVerticalContentAlignment(pCell As QsCell) As VCA

      Select Case pCell.Type
        Case QsCellType.TopHeader, QsCellType.DataTopHeader, QsCellType.TotalsTopHeader
          Return ConvertToVerticalContentAlignment(Me.Visualization.TopHeaderVerticalTextAlignment)

        Case Else
          Return VCA.Middle
      End Select

    End Function
    ''' <summary>
    ''' Returns -1 for an empty row or one whose first cell is not a DataLeftHeader, which is how
    ''' header rows and non-dimension rows are excluded. Otherwise it counts every DataLeftHeader
    ''' cell in the row: cells [DataLeftHeader, DataLeftHeader, Data, Data] give 2.
    ''' </summary>
    Private Function GetDimensionLevel(pRow As DataTableRow) As Integer

      Dim vLevel As Integer = 0

      If pRow.Cells.Count = 0 OrElse pRow.Cells.First.Type <> CellType.DataLeftHeader Then
        Return -1
      Else
        For Each vCell As DataTableCell In pRow.Cells
          If vCell.Type = CellType.DataLeftHeader Then
            vLevel += 1
          End If
        Next
        Return vLevel
      End If

    End Function
    ''' <summary>
    ''' Maps the horizontal alignment enum onto vertical positions: Left gives Top, Centered gives
    ''' Middle, Right gives Bottom. Any other value throws, which stops the styling of that header
    ''' cell.
    ''' </summary>
    Private Function ConvertToVerticalContentAlignment(pQsTextAlignment As Model.QsTextAlignment) As VCA

      Select Case pQsTextAlignment
        Case Model.QsTextAlignment.Left
          Return VCA.Top
        Case Model.QsTextAlignment.Centered
          Return VCA.Middle
        Case Model.QsTextAlignment.Right
          Return VCA.Bottom
        Case Else
          Throw New Exception("The Qlik Sense text alignment '" & pQsTextAlignment.ToString() & "' cannot be converted.")
      End Select

    End Function
#End Region

  End Class

End Namespace
