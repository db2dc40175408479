' Edits a collection of up to four rows of cells on a custom-drawn canvas inside a property grid.
' Every canvas render builds a fresh RenderingContext from the current Value and the last cached
' mouse position; that context lays out rows, cells and plus/minus buttons and records their hit
' regions under string keys. Mouse moves update the cached position and re-render, so hover
' colours and the cursor follow the pointer. Clicks read the keys recorded by the last render,
' change Value, raise the commit notification and render again.
Imports QuabeTor.Interop

Namespace Ui
Friend Class TrueChartGraphicCustomGridPropertyGridEditor
    Inherits PropertyGridEditor

#Region "Private data"
    ''' <summary>
    ''' Backing store for Value; stays Nothing until assigned or until the first render creates an
    ''' empty collection.
    ''' </summary>
    Private m_Value As InteropStructureCollection(Of TrueChartGraphicExtractionParametersGridRowStructure) = Nothing
#End Region


#Region "Private events"
#Region "Canvas"
    ''' <summary>
    ''' Rebuilds the layout on every paint, so the hit regions used by later clicks always match
    ''' what was last drawn.
    ''' </summary>
    Private Sub GridCvs_Render(pDevice As Rendering.GdiPlus.GdiPlusDevice, pSection As Rectangle, pRegion As Rectangle) Handles GridCvs.Render
        ' Assigning through the property rather than the field also runs ReloadData.
        If Value Is Nothing
            Value = New InteropStructureCollection(Of TrueChartGraphicExtractionParametersGridRowStructure)()
        End If

        CachedRenderingContext = New RenderingContext(DpiContext, pDevice, pRegion, Value, CachedMousePosition)
        With CachedRenderingContext
            .Render()

            ' Button keys are checked before cell keys because the cell-level buttons lie inside
            ' the cell rectangles.
            If .GetHoveredButtonKey() <> String.Empty
                GridCvs.Cursor = Cursors.Hand
            Else
                If .GetHoveredCellKey() <> String.Empty
                    GridCvs.Cursor = Cursors.Hand
                Else
                    GridCvs.Cursor = Cursors.Default
                End If
            End if
        End With
    End Sub

    Private Sub GridCvs_QueryContentSize(ByRef pSize As Size, pAvailableSize As Size) Handles GridCvs.QueryContentSize
        pSize = pAvailableSize
    End Sub

    Private Sub GridCvs_CanvasMouseMoved(pLocation As Point) Handles GridCvs.CanvasMouseMoved
        ' Only the position is cached here; hover state is worked out during the render this call
        ' triggers.
        CachedMousePosition = pLocation

        GridCvs.PerformRendering(False)
    End Sub

    ''' <summary>
    ''' The click location is not used: hit-testing relies on the position cached by the last mouse
    ''' move and the regions of the last render.
    ''' </summary>
    Private Sub GridCvs_CanvasClicked(pLocation As Point) Handles GridCvs.CanvasClicked
        Dim lCellCoord As String = String.Empty
        Dim lButtonKey As String = String.Empty
        Dim lStructure As TrueChartGraphicExtractionParametersGridCellStructure = Nothing

        ' Nothing happens if no render has run yet.
        If CachedRenderingContext IsNot Nothing 
            lButtonKey = CachedRenderingContext.GetHoveredButtonKey()

            ' A new row always starts with one empty cell, so rows added here never have zero
            ' cells.
            If lButtonKey = "appendrow"
                Value.Add(New TrueChartGraphicExtractionParametersGridRowStructure())
                Value.Last().Cells.Add(New TrueChartGraphicExtractionParametersGridCellStructure())
                RaiseValueCommitted()

                GridCvs.PerformRendering(False)

                Exit Sub
            End If

            ' Key format is "removerow|index", e.g. "removerow|2" removes the third row.
            If lButtonKey.StartsWith("removerow|")
                Value.RemoveAt(Convert.ToInt16(lButtonKey.Split("|"c).Last()))
                RaiseValueCommitted()

                GridCvs.PerformRendering(False)

                Exit Sub
            End If

            ' Key format is "appendcell|rowIndex"; the new cell goes to the end of that row.
            If lButtonKey.StartsWith("appendcell|")
                Value(Convert.ToInt16(lButtonKey.Split("|"c).Last())).Cells.Add(New TrueChartGraphicExtractionParametersGridCellStructure())
                RaiseValueCommitted()

                GridCvs.PerformRendering(False)

                Exit Sub
            End If

            ' Key format is "removecell|row;cell", e.g. "removecell|1;0" gives row 1 and cell 0.
            If lButtonKey.StartsWith("removecell|")
                With Value(Convert.ToInt16(lButtonKey.Split("|"c).Last().Split(";"c).First()))
                    .Cells.RemoveAt(Convert.ToInt16(lButtonKey.Split("|"c).Last().Split(";"c).Last()))

                    ' Removing a row's last cell also removes the row, so no row is left with zero
                    ' cells.
                    If .Cells.Count = 0
                        Value.RemoveAt(Convert.ToInt16(lButtonKey.Split("|"c).Last().Split(";"c).First()))
                    End if
                End With
                RaiseValueCommitted()

                GridCvs.PerformRendering(False)

                Exit Sub
            End If


            ' Cell keys are "row;cell" without a prefix, e.g. "0;2".
            lCellCoord = CachedRenderingContext.GetHoveredCellKey()
            If lCellCoord <> String.Empty
                lStructure = Value(Convert.ToInt16(lCellCoord.Split(";"c).First())).Cells(Convert.ToInt16(lCellCoord.Split(";"c).Last()))

                Dim lForm As New TrueChartExtractionParametersGridCellForm()
                ' The dialog receives the clicked cell structure; only an OK result raises the
                ' commit and redraws.
                If lForm.ShowDialog(lStructure) = DialogResult.OK
                    RaiseValueCommitted()

                    GridCvs.PerformRendering(False)
                End if
            End If
        End if
    End Sub
#End Region
#End Region

#Region "Constructor and destructor"
    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub
#End Region

#Region "Internal properties"
    ''' <summary>
    ''' Height is fixed at 169 scaled units; the return value is the Y where the next editor starts.
    ''' </summary>
    Friend Overrides Function CalculateLayout(pCurrentY As Integer, pWidth As Integer) As Integer
        CalculatedVisibility = Visible
        CalculatedWidth = pWidth
        CalculatedHeight = DpiContext.Scale(169)              
        CalculatedX = 0
        CalculatedY = pCurrentY

        ' An editor that is not effectively visible adds no height, so the next editor starts at
        ' the same Y.
        If Not CalculatedEffectiveVisibility 
            Return pCurrentY
        Else
            Return pCurrentY + CalculatedHeight
        End If
    End Function

    Friend Overrides Sub ApplyLayout()
        MyBase.ApplyLayout()

        ' Thin vertical line at a scaled x of 7 along the left edge.
        With LeftBorderPnl
            .Left = DpiContext.Scale(7)
            .Top = 0
            .Width = 1
            .Height = ClientRectangle.Height - 1
        End with

        With BottomBorderPnl
            .Left = 0
            ' Bottom line sits on the last scaled pixel row of the client area.
            .Top = ClientRectangle.Height - DpiContext.Scale(1)
            .Height = 1
            .Width = ClientRectangle.Width
        End with

        ' The canvas begins at the left border's x and stops above the bottom border, filling the
        ' rest of the client area.
        With GridCvs
            .Left = LeftBorderPnl.Left
            .Top = 0
            .Width = ClientRectangle.Width - .Left
            .Height = ClientRectangle.Height - BottomBorderPnl.Height
        End With
    End Sub

    ''' <summary>
    ''' Setting the collection redraws the canvas straight away; the getter returns the stored
    ''' reference.
    ''' </summary>
    Friend Property Value As InteropStructureCollection(Of TrueChartGraphicExtractionParametersGridRowStructure)
        Get
            Return m_Value
        End Get
        Set(pValue As InteropStructureCollection(Of TrueChartGraphicExtractionParametersGridRowStructure))
            m_Value = pValue

            ReloadData()
        End Set
    End Property
#End Region

#Region "Private properties"
    ''' <summary>
    ''' Last point reported by CanvasMouseMoved, in canvas coordinates; Point.Empty until the mouse
    ''' first moves.
    ''' </summary>
    Private Property CachedMousePosition As Point = Point.Empty
    ''' <summary>
    ''' Context of the most recent render; clicks query its hit regions.
    ''' </summary>
    Private Property CachedRenderingContext As RenderingContext = Nothing
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Redraws only; layout and hit regions are rebuilt inside the render handler.
    ''' </summary>
    Friend Sub ReloadData()
        GridCvs.PerformRendering(False)
    End Sub
#End Region
    
    ''' <summary>
    ''' Lays out and draws the grid for one render and keeps the resulting regions for hover and
    ''' click lookups.
    ''' </summary>
    Private Class RenderingContext
        Friend Sub New(pContext As DpiContext, pDevice As Rendering.GdiPlus.GdiPlusDevice, pRegion As Rectangle, pContent As IEnumerable(Of TrueChartGraphicExtractionParametersGridRowStructure), pMousePosition As Point)
            MyBase.New()

            _Context = pContext
            _Device = pDevice
            _Region = pRegion
            _Content = pContent
            _MousePosition = pMousePosition
        End Sub

        Private ReadOnly Property Context As DpiContext = Nothing
        Private ReadOnly Property Device As Rendering.GdiPlus.GdiPlusDevice = Nothing
        Private ReadOnly Property Region As Rectangle = Rectangle.Empty
        Private ReadOnly Property MousePosition As Point = Point.Empty
        Private ReadOnly Property Content As IEnumerable(Of TrueChartGraphicExtractionParametersGridRowStructure) = Nothing
        ''' <summary>
        ''' Always four entries after Render, one per row slot, including empty slots.
        ''' </summary>
        Private ReadOnly Property RowRegions As New List(Of Rectangle)()
        ''' <summary>
        ''' One inner list per content row, holding that row's cell rectangles in order.
        ''' </summary>
        Private ReadOnly Property CellRegions As New List(Of List(Of Rectangle))()
        ''' <summary>
        ''' Maps each drawn button's key to its rectangle; rebuilt on every Render.
        ''' </summary>
        Private ReadOnly Property ButtonRegions As New Dictionary(Of String, Rectangle)()

        Friend Sub Render()
            Dim lRowHeight As Single = Single.MinValue
            Dim lCellWidth As Single = Single.MinValue

            RowRegions.Clear()
            CellRegions.Clear()
            ButtonRegions.Clear()

            ' All four slots share the height left after spacing and padding: with a region 168
            ' high at scale 1, (168 - 3*5 - 2*5) / 4 = 35.75.
            lRowHeight = (Region.Height - (MaximumRowIndex() * RowSpacing()) - (2 * Padding())) / MaximumNumberOfRows()
            For lLoopIndex As Integer = 0 To MaximumRowIndex()
                ' Slot i starts at (i+1) row spacings plus i row heights below the top; the Single
                ' values become whole pixels when the Rectangle is built.
                RowRegions.Add(New Rectangle(Region.X + Padding(), Region.Y + ((lLoopIndex + 1) * RowSpacing()) + (lLoopIndex * lRowHeight), Region.Width - 2 * Padding(), lRowHeight))
            Next lLoopIndex

            For lRowLoopIndex As Integer = 0 To Content.Count - 1
                ' ButtonSize plus (height - ButtonSize) adds up to the row height, so a square
                ' column as wide as the row is high is kept for the row button. Example: width
                ' 200, height 35, two cells, scale 1 gives (200 - 5 - 35) / 2 = 80.
                lCellWidth = (RowRegions(lRowLoopIndex).Width - ((Content(lRowLoopIndex).Cells.Count - 1) * CellSpacing()) - ButtonSize() - (RowRegions(lRowLoopIndex).Height - ButtonSize())) / Content(lRowLoopIndex).Cells.Count

                CellRegions.Add(New List(Of Rectangle)())
                For lCellLoopIndex As Integer = 0 To Content(lRowLoopIndex).Cells.Count - 1
                    ' Continuing that example, cell 0 starts at X + 35 and cell 1 at X + 35 + 80 +
                    ' 5 = X + 120, ending at X + 200.
                    CellRegions.Last().Add(New Rectangle(RowRegions(lRowLoopIndex).X + ButtonSize() + (RowRegions(lRowLoopIndex).Height - ButtonSize()) + (lCellLoopIndex * lCellWidth) + (lCellLoopIndex * CellSpacing()), RowRegions(lRowLoopIndex).Y, lCellWidth, RowRegions(lRowLoopIndex).Height))
                Next lCellLoopIndex
            Next lRowLoopIndex

            ' Row buttons are drawn first and cell buttons last, so cell buttons are painted over
            ' the cells; every button adds its key to ButtonRegions while drawing.
            RenderRowButtons()
            RenderCells()
            RenderCellButtons()
        End Sub

        Private ReadOnly Property ButtonSize As Single
            Get
                Return Context.Scale(15)
            End Get
        End Property

        Private ReadOnly Property ButtonLineLength As Single
            Get
                ' At scale 1 the button is 15 wide, so the bar is 9 long and 1.125 thick.
                Return ButtonSize() * 0.6
            End Get
        End Property

        Private ReadOnly Property ButtonLineThickness As Single
            Get
                Return ButtonSize() * 0.075
            End Get
        End Property

        Private Sub RenderRowButtons()
            Dim lOffset As Single = Single.MinValue

            ' The same offset centres the button both across the square left column and down the
            ' row, since that column is as wide as the row is high.
            lOffset = (RowRegions.First().Height() / 2) - (ButtonSize() / 2)

            For lLoopIndex As Integer = 0 To Content.Count() - 1
                With RowRegions(lLoopIndex)
                    RenderButton(New Point(.X + lOffset, .Y + lOffset), "minus", "removerow|" + lLoopIndex.ToString())
                End With
            Next lLoopIndex

            ' The append button takes the first empty slot, so it disappears once all four rows
            ' are used.
            If Content.Count() < MaximumNumberOfRows()
                With RowRegions(Content.Count)
                    RenderButton(New Point(.X + lOffset, .Y + lOffset), "plus", "appendrow")
                End With
            End if
        End Sub

        Private Sub RenderCells()
            For lLoopIndex As Integer = 0 To Content.Count - 1
                RenderCells(lLoopIndex)
            Next lLoopIndex
        End Sub

        Private Sub RenderCells(pRowIndex As Integer)
            For lLoopIndex As Integer = 0 To CellRegions(pRowIndex).Count - 1
                RenderCell(pRowIndex, lLoopIndex)
            Next lLoopIndex
        End Sub

        Private Sub RenderCell(pRowIndex As Integer, pCellIndex As Integer)
            Dim lBorderColor As Color = CellNormalBorderColor()
            Dim lBackgroundColor As Color = CellNormalBackgroundColor()

            ' Needs CellRegions to be complete, which Render ensures before calling RenderCells.
            If GetHoveredCellKey() = pRowIndex.ToString() + ";" + pCellIndex.ToString
                lBorderColor = CellHoverdBorderColor()
                lBackgroundColor = CellHoveredBackgroundColor()
            End If

            Device.RenderRectangle(CellRegions(pRowIndex)(pCellIndex), lBorderColor, lBackgroundColor)

            If Not Content(pRowIndex).Cells(pCellIndex).IsEmpty()
                With CellRegions(pRowIndex)(pCellIndex)
                    ' The text area leaves room on the right for two buttons and their spacing, so
                    ' the label never runs under the cell's buttons.
                    Device.RenderText(New Rectangle(.X + CellPadding(), .Y + CellPadding(), .Width - CellButtonSpacing() - (2 * ButtonSize()) - (2 * CellPadding()), .Height - (2 * CellPadding())), Rendering.GdiPlus.GdiPlusTextLine.Parse(Content(pRowIndex).Cells(pCellIndex).SubChartId()), New Font("Segoe UI", 8), ButtonNormalForegroundColor(), HorizontalContentAlignment.Left, VerticalContentAlignment.Middle, False)
                End With
            End if
        End Sub

        Private Sub RenderCellButtons()
            For lLoopIndex As Integer = 0 To CellRegions.Count - 1
                RenderCellButtons(lLoopIndex)
            Next lLoopIndex
        End Sub

        Private Sub RenderCellButtons(pRowIndex As Integer)
            For lLoopIndex As Integer = 0 To CellRegions(pRowIndex).Count - 1
                RenderCellButtons(pRowIndex, lLoopIndex, lLoopIndex = (CellRegions(pRowIndex).Count - 1))
            Next lLoopIndex
        End Sub

        Private Sub RenderCellButtons(pRowIndex As Integer, pCellIndex As Integer, pLastCell As Boolean)
            With CellRegions(pRowIndex)(pCellIndex)
                ' Only the last cell of a row gets the plus button, placed to the right of its
                ' minus button; other cells get a single minus at the far right.
                If pLastCell
                    RenderButton(New Point(.Right - CellPadding() - (2 * ButtonSize()) - CellButtonSpacing(), .Y + ((.Height() / 2) - (ButtonSize() / 2))), "minus", "removecell|" + pRowIndex.ToString() + ";" + pCellIndex.ToString())
                    RenderButton(New Point(.Right - CellPadding() - ButtonSize(), .Y + ((.Height() / 2) - (ButtonSize() / 2))), "plus", "appendcell|" + pRowIndex.ToString())
                Else
                    RenderButton(New Point(.Right - CellPadding() - ButtonSize(), .Y + ((.Height() / 2) - (ButtonSize() / 2))), "minus", "removecell|" + pRowIndex.ToString() + ";" + pCellIndex.ToString())
                End if
            End With
        End Sub

        Private Sub RenderButton(pLocation As Point, pButtonType As String, pButtonKey As String)
            Dim lRectangle As New Rectangle()
            Dim lLineOffset As Single = Single.MinValue
            Dim lCrossOffset As Single = Single.MinValue
            Dim lBackgroundColor As Color = Color.Empty
            Dim lForegroundColor As Color = Color.Empty

            lRectangle = New Rectangle(pLocation, New Size(ButtonSize(), ButtonSize()))
            ' Dictionary.Add throws on a duplicate key; keys stay unique because each holds its
            ' row and cell indices.
            ButtonRegions.Add(pButtonKey, lRectangle)
            ' Centres the bar along its length: (15 - 9) / 2 = 3 at scale 1.
            lLineOffset = (lRectangle.Width() - ButtonLineLength()) / 2
            ' Centres the bar across its thickness: (15 - 1.125) / 2 = 6.9375 at scale 1.
            lCrossOffset = (lRectangle.Height() - ButtonLineThickness()) / 2

            If lRectangle.Contains(MousePosition()) 
                lBackgroundColor = ButtonHoveredBackgroundColor()
                lForegroundColor = ButtonHoveredForegroundColor()
            Else
                lBackgroundColor = ButtonNormalBackgroundColor()
                lForegroundColor = ButtonNormalForegroundColor()
            End if

            ' The border always uses the hovered background colour; only the fill changes with
            ' hover.
            Device.RenderRectangle(lRectangle, ButtonHoveredBackgroundColor(), lBackgroundColor)

            Device.RenderRectangle(New Rectangle(lRectangle.X + lLineOffset, lRectangle.Y + lCrossOffset, ButtonLineLength(), ButtonLineThickness()), lForegroundColor, lForegroundColor)
            ' Every button draws the horizontal bar; "plus" adds the same bar turned on its side.
            If pButtonType = "plus"
                Device.RenderRectangle(New Rectangle(lRectangle.X + lCrossOffset, lRectangle.Y + lLineOffset, ButtonLineThickness(), ButtonLineLength()), lForegroundColor, lForegroundColor)
            End If
        End Sub

        ''' <summary>
        ''' Returns the first recorded button that contains the cached mouse position, or an empty
        ''' string when none does.
        ''' </summary>
        Friend Function GetHoveredButtonKey() As String
            For Each lLoopEntry As KeyValuePair(Of String, Rectangle) In ButtonRegions
                If lLoopEntry.Value.Contains(MousePosition)
                    Return lLoopEntry.Key
                End if
            Next lLoopEntry

            Return String.Empty
        End Function

        ''' <summary>
        ''' Returns "row;cell" for the first cell that contains the mouse position, scanning rows
        ''' then cells, or an empty string.
        ''' </summary>
        Friend Function GetHoveredCellKey() As String
            For lRowLoopIndex As Integer = 0 To CellRegions.Count() - 1
                For lCellLoopIndex As integer = 0 To CellRegions(lRowLoopIndex).Count() - 1
                    If CellRegions(lRowLoopIndex)(lCellLoopIndex).Contains(MousePosition())
                        Return lRowLoopIndex.ToString() + ";" + lCellLoopIndex.ToString()
                    End if
                Next lCellLoopIndex
            Next lRowLoopIndex

            Return String.Empty
        End Function

#Region "Constants" 
        Private ReadOnly Property Padding As Single
            Get
                Return Context.Scale(5)
            End Get
        End Property

        Private ReadOnly Property RowSpacing As Single
            Get
                Return Context.Scale(5)
            End Get
        End Property

        Private ReadOnly Property ButtonNormalBackgroundColor As Color = Color.FromArgb(240, 240, 240)
        Private ReadOnly Property ButtonNormalForegroundColor As Color = Color.FromArgb(50, 50, 50)
        Private ReadOnly Property ButtonHoveredBackgroundColor As Color = Color.LightGray()
        Private ReadOnly Property ButtonHoveredForegroundColor As Color = Color.FromArgb(50, 50, 50)
        
        ''' <summary>
        ''' With four rows the last slot index is 3; the layout uses this count of gaps between
        ''' slots.
        ''' </summary>
        Private ReadOnly Property MaximumRowIndex As Short
            Get
                Return MaximumNumberOfRows() - 1
            End Get
        End Property

        ''' <summary>
        ''' Fixed number of row slots drawn, whatever the content holds.
        ''' </summary>
        Private ReadOnly Property MaximumNumberOfRows As Short = 4

        Private ReadOnly Property CellSpacing As Single
            Get
                Return Context.Scale(5)
            End Get
        End Property

        Private ReadOnly Property CellPadding As Single
            Get
                return Context.Scale(5)
            End Get
        End Property

        Private ReadOnly Property CellButtonSpacing As Single
            Get
                Return Context.Scale(3)
            End Get
        End Property

        Private ReadOnly Property CellNormalBackgroundColor As Color = Color.FromArgb(248, 252, 255)
        Private ReadOnly Property CellNormalBorderColor As Color = Color.FromArgb(220, 230, 255)
        Private ReadOnly Property CellHoveredBackgroundColor As Color = Color.FromArgb(220, 230, 255)
        Private ReadOnly Property CellHoverdBorderColor As Color = Color.FromArgb(220, 230, 255)
#End Region
    End Class
End Class
End Namespace
