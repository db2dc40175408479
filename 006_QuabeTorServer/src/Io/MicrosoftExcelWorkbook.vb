' Wraps one Aspose.Cells workbook so that tagged content can be found by regular expression, then
' read, replaced or deleted, and so that the result can be exported or printed. FindContent
' searches header and footer sections, charts, pictures, text boxes, cells, hyperlinks and the
' sheet name. It returns WorkbookContent objects, each holding a WorkbookContentContainerReference
' that records where the match sits. GetContainerContent, SetContainerContent and DeleteContainer
' take those references back and dispatch on their exact runtime type. Writing a data table into a
' cell can insert or delete rows; these are returned as MicrosoftExcelWorkbookChanges so that row
' indices taken before the write can be shifted with GetEffectivelyAddedOrRemovedRows. Cell text
' is escaped by GetSafeText when written and restored by GetContent, which also recalculates
' formulas and pivot tables before converting to xlsx, xlsm, PDF, HTML or a stacked PNG.
Imports System.IO
Imports Aspose.Cells
Imports Aspose.Cells.Charts
Imports Aspose.Cells.Drawing
Imports Aspose.Cells.Pivot
Imports Aspose.Cells.Rendering
Imports System.Drawing.Printing
Imports System.Text.RegularExpressions
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Persistency.Entities
Imports QuabeTor.Server.Persistency.Entities.Expression
Imports QuabeTor.Server.Rendering
Imports QuabeTor.Server.Rendering.GdiPlus
Imports QuabeTor.Server.Styling
Imports QuabeTor.Server.Text

Namespace Io

  ''' <summary>
  ''' Owns a single Aspose.Cells Workbook for its whole lifetime, and Close and Dispose both end up
  ''' disposing it. Worksheets are addressed throughout by their UniqueId string, not by name or
  ''' position, so renaming or moving a sheet does not change a stored reference.
  ''' </summary>
  Friend Class MicrosoftExcelWorkbook
    Implements IDisposable

#Region "Types"

    ''' <summary>
    ''' Base of every location handle built by FindContent; it carries only the UniqueId of the
    ''' worksheet, which GetWorksheet resolves by scanning all sheets. Subclasses add the position
    ''' inside that sheet. The Select Case blocks in GetContainerContent, SetContainerContent and
    ''' DeleteContainer compare the exact subclass type, so a further subclass of one of these types
    ''' would not be recognised by them.
    ''' </summary>
    Friend MustInherit Class WorkbookContentContainerReference
      Inherits BaseObject

      Private _WorksheetId As String = String.Empty

      Friend ReadOnly Property WorksheetId As String
        Get
          Return Me._WorksheetId
        End Get
      End Property

      Friend Sub New(ByVal pWorksheetId As String)
        MyBase.New()

        Me._WorksheetId = pWorksheetId
      End Sub

    End Class

    ''' <summary>
    ''' Points at a piece of text inside one of the eighteen header or footer strings of a sheet.
    ''' Area picks header or footer, AreaType picks the normal, first-page or even-page variant, and
    ''' Section picks left, centre or right, which ConvertToPageSetupSection turns into 0, 1 or 2
    ''' for the page setup API.
    ''' </summary>
    Friend Class WorkbookWorksheetPageSetupAreaSectionPortionReference
      Inherits WorkbookContentContainerReference

      Private _Area As MicrosoftExcelWorkbookPageSetupArea = MicrosoftExcelWorkbookPageSetupArea.Header
      Private _AreaType As MicrosoftExcelWorkbookPageSetupAreaType = MicrosoftExcelWorkbookPageSetupAreaType.Normal
      Private _Section As MicrosoftExcelWorkbookPageSetupAreaSection = MicrosoftExcelWorkbookPageSetupAreaSection.Left
      ''' <summary>
      ''' Holds the matched text itself rather than a position. ReplaceHeaderOrFooter applies
      ''' String.Replace with it, so every occurrence of that text in the section is changed, not
      ''' only the one that was found.
      ''' </summary>
      Private _Portion As String = String.Empty

      Friend ReadOnly Property Area As MicrosoftExcelWorkbookPageSetupArea
        Get
          Return Me._Area
        End Get
      End Property

      Friend ReadOnly Property AreaType As MicrosoftExcelWorkbookPageSetupAreaType
        Get
          Return Me._AreaType
        End Get
      End Property

      Friend ReadOnly Property Section As MicrosoftExcelWorkbookPageSetupAreaSection
        Get
          Return Me._Section
        End Get
      End Property

      Friend ReadOnly Property Portion As String
        Get
          Return Me._Portion
        End Get
      End Property

      Friend Sub New(ByVal pWorksheetId As String, ByVal pArea As MicrosoftExcelWorkbookPageSetupArea, ByVal pAreaType As MicrosoftExcelWorkbookPageSetupAreaType, ByVal pSection As MicrosoftExcelWorkbookPageSetupAreaSection, ByVal pPortion As String)
        MyBase.New(pWorksheetId)

        Me._Area = pArea
        Me._AreaType = pAreaType
        Me._Section = pSection
        Me._Portion = pPortion
      End Sub

    End Class

    ''' <summary>
    ''' Locates a substring of a worksheet name. StartIndex and EndIndex are both inclusive
    ''' character positions taken from a regex match: a match of length 4 at index 6 gives 6 and 9.
    ''' </summary>
    Friend Class WorkbookWorksheetNamePortionReference
      Inherits WorkbookContentContainerReference

      Private _StartIndex As Integer = Integer.MinValue
      Private _EndIndex As Integer = Integer.MinValue

      Friend ReadOnly Property StartIndex As Integer
        Get
          Return Me._StartIndex
        End Get
      End Property

      Friend ReadOnly Property EndIndex As Integer
        Get
          Return Me._EndIndex
        End Get
      End Property

      Friend Sub New(ByVal pWorksheetId As String, ByVal pStartIndex As Integer, ByVal pEndIndex As Integer)
        MyBase.New(pWorksheetId)

        Me._StartIndex = pStartIndex
        Me._EndIndex = pEndIndex
      End Sub

    End Class

    ''' <summary>
    ''' Shared base for locations anchored to one cell. For pictures, charts and text boxes the row
    ''' and column are the shape's upper-left anchor, not a cell that holds the content.
    ''' </summary>
    Friend MustInherit Class WorkbookCellBasedReference
      Inherits WorkbookContentContainerReference

      Private _RowIndex As Integer = Integer.MinValue
      Private _ColumnIndex As Integer = Integer.MinValue

      Friend ReadOnly Property RowIndex As Integer
        Get
          Return Me._RowIndex
        End Get
      End Property

      Friend ReadOnly Property ColumnIndex As Integer
        Get
          Return Me._ColumnIndex
        End Get
      End Property

      Friend Sub New(ByVal pWorksheetId As String, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer)
        MyBase.New(pWorksheetId)

        Me._RowIndex = pRowIndex
        Me._ColumnIndex = pColumnIndex
      End Sub

    End Class

    Friend Class WorkbookCellReference
      Inherits WorkbookCellBasedReference

      Friend Sub New(ByVal pWorksheetId As String, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer)
        MyBase.New(pWorksheetId, pRowIndex, pColumnIndex)
      End Sub

    End Class

    ''' <summary>
    ''' Refers to an existing hyperlink object. SetContainerContent edits this very object and
    ''' DeleteContainer calls Delete on it, while the row and column are the top-left of its area
    ''' and are used when replacement text is written.
    ''' </summary>
    Friend Class WorkbookHyperlinkReference
      Inherits WorkbookCellBasedReference

      Private _Hyperlink As Aspose.Cells.Hyperlink = Nothing

      Friend ReadOnly Property Hyperlink As Aspose.Cells.Hyperlink
        Get
          Return Me._Hyperlink
        End Get
      End Property

      Friend Sub New(ByVal pWorksheetId As String, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer, ByVal pHyperlink As Aspose.Cells.Hyperlink)
        MyBase.New(pWorksheetId, pRowIndex, pColumnIndex)

        Me._Hyperlink = pHyperlink
      End Sub

    End Class

    ''' <summary>
    ''' Picture location. PictureId is the shape Id that GetPicture looks up, and Width and Height
    ''' are copied from the picture at the time it was found.
    ''' </summary>
    Friend Class WorkbookPictureReference
      Inherits WorkbookCellBasedReference

      Private _PictureId As Integer = Integer.MinValue
      Private _Width As Integer = Integer.MinValue
      Private _Height As Integer = Integer.MinValue
      ''' <summary>
      ''' Number of rows the picture covers, counted as lower-right row minus upper-left row plus
      ''' one; a picture anchored from row 4 to row 6 gives 3.
      ''' </summary>
      Private _RowSpan As Integer = Integer.MinValue

      Friend ReadOnly Property PictureId As Integer
        Get
          Return Me._PictureId
        End Get
      End Property

      Friend ReadOnly Property Width As Integer
        Get
          Return Me._Width
        End Get
      End Property

      Friend ReadOnly Property Height As Integer
        Get
          Return Me._Height
        End Get
      End Property

      Friend ReadOnly Property RowSpan As Integer
        Get
          Return Me._RowSpan
        End Get
      End Property

      Friend Sub New(ByVal pWorksheetId As String, ByVal pPictureId As Integer, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer, ByVal pWidth As Integer, ByVal pHeight As Integer, ByVal pRowSpan As Integer)
        MyBase.New(pWorksheetId, pRowIndex, pColumnIndex)

        Me._PictureId = pPictureId
        Me._Width = pWidth
        Me._Height = pHeight
        Me._RowSpan = pRowSpan
      End Sub

    End Class

    ''' <summary>
    ''' Chart location. ChartShapeId is compared with ChartObject.Id by GetChart, and RowSpan is
    ''' computed in the same way as for pictures.
    ''' </summary>
    Friend Class WorkbookChartReference
      Inherits WorkbookCellBasedReference

      Private _ChartShapeId As Integer = Integer.MinValue
      Private _RowSpan As Integer = Integer.MinValue

      Friend ReadOnly Property ChartShapeId As Integer
        Get
          Return Me._ChartShapeId
        End Get
      End Property

      Friend ReadOnly Property RowSpan As Integer
        Get
          Return Me._RowSpan
        End Get
      End Property

      Friend Sub New(ByVal pWorksheetId As String, ByVal pChartShapeId As Integer, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer, ByVal pRowSpan As Integer)
        MyBase.New(pWorksheetId, pRowIndex, pColumnIndex)

        Me._ChartShapeId = pChartShapeId
        Me._RowSpan = pRowSpan
      End Sub

    End Class

    ''' <summary>
    ''' Identifies a match inside a text box's HtmlText, so StartIndex and Length are positions in
    ''' the HTML markup, not in the visible text. SetContainerContent splices the new value at
    ''' exactly these positions, so they stay valid only until that text box's HTML changes.
    ''' </summary>
    Friend Class WorkbookTextBoxReference
      Inherits WorkbookCellBasedReference

      Private _TextBoxShapeId As Integer = Integer.MinValue
      Private _StartIndex As Integer = Integer.MinValue
      Private _Length As Integer = Integer.MinValue
      Private _RowSpan As Integer = Integer.MinValue

      Friend ReadOnly Property TextBoxShapeId As Integer
        Get
          Return Me._TextBoxShapeId
        End Get
      End Property

      Friend ReadOnly Property StartIndex As Integer
        Get
          Return Me._StartIndex
        End Get
      End Property

      Friend ReadOnly Property Length As Integer
        Get
          Return Me._Length
        End Get
      End Property

      Friend ReadOnly Property RowSpan As Integer
        Get
          Return Me._RowSpan
        End Get
      End Property

      Friend Sub New(ByVal pWorksheetId As String, ByVal pTextBoxShapeId As Integer, ByVal pStartIndex As Integer, ByVal pLength As Integer, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer, ByVal pRowSpan As Integer)
        MyBase.New(pWorksheetId, pRowIndex, pColumnIndex)

        Me._TextBoxShapeId = pTextBoxShapeId
        Me._StartIndex = pStartIndex
        Me._Length = pLength
        Me._RowSpan = pRowSpan
      End Sub

    End Class

    ''' <summary>
    ''' Result item of FindContent: the location plus the text that matched. Text is the string the
    ''' regex was tested against, and subclasses add a typed value.
    ''' </summary>
    Friend MustInherit Class WorkbookContent
      Private _ContainerReference As WorkbookContentContainerReference = Nothing
      Private _Text As String = String.Empty

      Friend ReadOnly Property ContainerReference As WorkbookContentContainerReference
        Get
          Return Me._ContainerReference
        End Get
      End Property

      Friend ReadOnly Property Text As String
        Get
          Return Me._Text
        End Get
      End Property

      Friend Sub New(ByVal pContainerReference As WorkbookContentContainerReference, pText As String)
        MyBase.New()

        Me._ContainerReference = pContainerReference
        Me._Text = pText
      End Sub

    End Class

    Friend Class WorkbookCellContent
      Inherits WorkbookContent

      Private _Content As Object = Nothing

      Friend ReadOnly Property Content As Object
        Get
          Return Me._Content
        End Get
      End Property

      Friend Sub New(ByVal pContainerReference As WorkbookContentContainerReference, pContent As Object)
        ' Text is derived from the value's ToString, and a Nothing value yields an empty string
        ' instead of failing.
        MyBase.New(pContainerReference, If(pContent Is Nothing, String.Empty, pContent.ToString))

        Me._Content = pContent
      End Sub

    End Class

    Friend Class WorkbookWorksheetPageSetupAreaSectionPortion
      Inherits WorkbookContent

      Private _Content As String = String.Empty

      Friend ReadOnly Property Content As String
        Get
          Return Me._Content
        End Get
      End Property

      Friend Sub New(ByVal pContainerReference As WorkbookContentContainerReference, ByVal pContent As String)
        MyBase.New(pContainerReference, pContent)

        Me._Content = pContent
      End Sub

    End Class

    Friend Class WorkbookWorksheetNamePortion
      Inherits WorkbookContent

      Private _Name As String = String.Empty

      Friend ReadOnly Property Name As String
        Get
          Return Me._Name
        End Get
      End Property

      Friend Sub New(ByVal pContainerReference As WorkbookContentContainerReference, ByVal pName As String)
        MyBase.New(pContainerReference, pName)

        Me._Name = pName
      End Sub

    End Class

    Friend Class WorkbookPicture
      Inherits WorkbookContent

      Private _Image As System.Drawing.Image = Nothing

      Friend ReadOnly Property Image As System.Drawing.Image
        Get
          Return Me._Image
        End Get
      End Property

      ''' <summary>
      ''' pImageData becomes Text; every call here passes the picture's AlternativeText, which is
      ''' the string FindContent matched.
      ''' </summary>
      Friend Sub New(ByVal pContainerReference As WorkbookPictureReference, ByVal pImage As System.Drawing.Image, ByVal pImageData As String)
        MyBase.New(pContainerReference, pImageData)

        Me._Image = pImage
      End Sub

    End Class

    ''' <summary>
    ''' Text is the chart's alternative text, the same string FindContent matched against.
    ''' </summary>
    Friend Class WorkbookChart
      Inherits WorkbookContent

      Friend Sub New(ByVal pContainerReference As WorkbookChartReference, ByVal pAlternativeText As String)
        MyBase.New(pContainerReference, pAlternativeText)
      End Sub

    End Class

    ''' <summary>
    ''' Text is the matched slice of the text box's HtmlText.
    ''' </summary>
    Friend Class WorkbookTextBoxPortion
      Inherits WorkbookContent

      Friend Sub New(ByVal pContainerReference As WorkbookTextBoxReference, ByVal pPortion As String)
        MyBase.New(pContainerReference, pPortion)
      End Sub

    End Class

    ''' <summary>
    ''' Records the row insertions and deletions that a write caused, in the order they were made.
    ''' The order matters because GetEffectivelyAddedOrRemovedRows walks the list sequentially and
    ''' moves its reference row as it goes.
    ''' </summary>
    Friend Class MicrosoftExcelWorkbookChanges

      Private _RowChanges As New List(Of MicrosoftExcelWorkbookAddedOrDeletedRowsChange)

      Private ReadOnly Property RowChanges As List(Of MicrosoftExcelWorkbookAddedOrDeletedRowsChange)
        Get
          Return Me._RowChanges
        End Get
      End Property

      Friend Sub Reset()
        Me.RowChanges.Clear()
      End Sub

      ''' <summary>
      ''' Appends the other list's entries after this one's and keeps their order.
      ''' </summary>
      Friend Sub Add(ByVal pChanges As MicrosoftExcelWorkbookChanges)
        Me.RowChanges.AddRange(pChanges.RowChanges)
      End Sub

      ''' <summary>
      ''' Returns True as soon as one insertion is found; an empty list or a list with only
      ''' deletions gives False.
      ''' </summary>
      Friend Function HasNonDeletionChange() As Boolean
        For Each lChange As MicrosoftExcelWorkbookAddedOrDeletedRowsChange In Me.RowChanges
          If lChange.IsDeletion = False Then
            Return True
          End If
        Next
        Return False
      End Function

      ''' <summary>
      ''' Scans a reversed copy of the list, so it returns the most recently registered insertion,
      ''' or Nothing if there is none.
      ''' </summary>
      Friend Function LastNonDeletion() As MicrosoftExcelWorkbookAddedOrDeletedRowsChange
        For Each lChange As MicrosoftExcelWorkbookAddedOrDeletedRowsChange In Me.RowChanges.ToArray.Reverse
          If lChange.IsDeletion = False Then
            Return lChange
          End If
        Next
        Return Nothing
      End Function

      Friend Sub RegisterRowChange(ByVal pIsDeletion As Boolean, ByVal pFirstRowIndex As Integer, ByVal pLastRowIndex As Integer, ByVal pFirstColumnIndex As Integer, ByVal pLastColumnIndex As Integer)
        Me.RowChanges.Add(New MicrosoftExcelWorkbookAddedOrDeletedRowsChange(pIsDeletion, pFirstRowIndex, pLastRowIndex, pFirstColumnIndex, pLastColumnIndex))
      End Sub

      ''' <summary>
      ''' Net count over every registered change whose column range reaches column 0 or beyond.
      ''' Integer.MaxValue as the reference row lets every change pass the row test and keeps the
      ''' reference row from moving.
      ''' </summary>
      Friend Function GetEffectivelyAddedOrRemovedRows() As Integer
        Return Me.GetEffectivelyAddedOrRemovedRows(Integer.MaxValue, 0, Integer.MaxValue)
      End Function

      ''' <summary>
      ''' Counts how many rows were net added (positive) or removed (negative) at or above a
      ''' reference row within a column band. A change counts only if it starts at or above the
      ''' current reference row and its columns overlap pFirstColumnIndex to pLastColumnIndex. Each
      ''' counted inserted row moves the reference down by one and each deleted row moves it up, so
      ''' later changes are compared against the shifted position. Example: rows 11 to 13 inserted,
      ''' then row 14 deleted, reference row 20. The insertion gives +3 and the reference becomes
      ''' 23; the deletion starts at 14, at or above 23, giving -1 and reference 22; the result is
      ''' 2.
      ''' </summary>
      Friend Function GetEffectivelyAddedOrRemovedRows(ByVal pReferenceRowIndex As Integer, ByVal pFirstColumnIndex As Integer, ByVal pLastColumnIndex As Integer) As Integer
        Dim lAddedOrRemovedRows As Integer = 0
        Dim lRefIndex As Integer = pReferenceRowIndex
        ' Row indices already counted as inserted. A row inserted by two registered changes is
        ' counted once, so two insertions both covering rows 11 and 12 add 2, not 4. Deletions are
        ' not tracked here, and each deleted row always subtracts one.
        Dim lCountedRows As New HashSet(Of Integer)

        For Each lRowChange As MicrosoftExcelWorkbookAddedOrDeletedRowsChange In Me.RowChanges
          ' A change whose LastRowIndex is below its FirstRowIndex still passes this test, but its
          ' inner loops run zero times, so it adds nothing.
          If lRowChange.FirstRowIndex <= lRefIndex AndAlso lRowChange.LastColumnIndex >= pFirstColumnIndex AndAlso lRowChange.FirstColumnIndex <= pLastColumnIndex Then
            If lRowChange.IsDeletion Then
              For lRowIndex As Integer = lRowChange.FirstRowIndex To lRowChange.LastRowIndex
                lAddedOrRemovedRows -= 1
                ' The Integer.MaxValue sentinel is left untouched, so the whole-sheet overload
                ' never has to add to it and its row test stays open for every change.
                If pReferenceRowIndex <> Integer.MaxValue Then
                  lRefIndex -= 1
                End If
              Next
            Else
              For lRowIndex As Integer = lRowChange.FirstRowIndex To lRowChange.LastRowIndex
                If lCountedRows.Contains(lRowIndex) = False Then
                  lCountedRows.Add(lRowIndex)
                  lAddedOrRemovedRows += 1
                  If pReferenceRowIndex <> Integer.MaxValue Then
                    lRefIndex += 1
                  End If
                End If
              Next
            End If
          End If
        Next

        Return lAddedOrRemovedRows
      End Function

    End Class

    ''' <summary>
    ''' Immutable description of one contiguous block of inserted or deleted rows and the column
    ''' band it affected. Whole-row changes are registered with columns 0 to Integer.MaxValue.
    ''' </summary>
    Friend Class MicrosoftExcelWorkbookAddedOrDeletedRowsChange

      Private _IsDeletion As Boolean = False
      Private _FirstRowIndex As Integer = Integer.MinValue
      Private _LastRowIndex As Integer = Integer.MinValue
      Private _FirstColumnIndex As Integer = Integer.MinValue
      Private _LastColumnIndex As Integer = Integer.MinValue

      Friend ReadOnly Property IsDeletion As Boolean
        Get
          Return Me._IsDeletion
        End Get
      End Property

      Friend ReadOnly Property FirstRowIndex As Integer
        Get
          Return Me._FirstRowIndex
        End Get
      End Property

      Friend ReadOnly Property LastRowIndex As Integer
        Get
          Return Me._LastRowIndex
        End Get
      End Property

      Friend ReadOnly Property FirstColumnIndex As Integer
        Get
          Return Me._FirstColumnIndex
        End Get
      End Property

      Friend Sub New(ByVal pIsDeletion As Boolean, ByVal pFirstRowIndex As Integer, ByVal pLastRowIndex As Integer, ByVal pFirstColumnIndex As Integer, ByVal pLastColumnIndex As Integer)
        Me._IsDeletion = pIsDeletion
        Me._FirstRowIndex = pFirstRowIndex
        Me._LastRowIndex = pLastRowIndex
        Me._FirstColumnIndex = pFirstColumnIndex
        Me._LastColumnIndex = pLastColumnIndex
      End Sub

      Friend ReadOnly Property LastColumnIndex As Integer
        Get
          Return Me._LastColumnIndex
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Maps a table's logical cell positions to real sheet cells when the target rows already
    ''' contain merged areas. Each logical column is the next column that is not a trailing part of
    ''' a merged area, as computed by GetEffectiveColumnIndex. The map is captured once per row, so
    ''' it must be built after any rows are inserted and before the table write adds its own merges.
    ''' </summary>
    Private Class TableTargetRange

      Private _Sheet As Worksheet = Nothing
      Private _FirstRowIndex As Integer = Integer.MinValue
      Private _FirstColumnIndex As Integer = Integer.MinValue
      Private _TargetRows As New List(Of TableTargetRangeRow)
      ''' <summary>
      ''' True when any mapped cell was already merged at the time the range was captured;
      ''' SetCellContentToTable then refuses every column width type except DoNotSet.
      ''' </summary>
      Private _HadMergedCellsAtInitialization As Boolean = False

      Private ReadOnly Property Sheet As Worksheet
        Get
          Return Me._Sheet
        End Get
      End Property

      Private ReadOnly Property FirstRowIndex As Integer
        Get
          Return Me._FirstRowIndex
        End Get
      End Property

      Private ReadOnly Property FirstColumnIndex As Integer
        Get
          Return Me._FirstColumnIndex
        End Get
      End Property

      Private ReadOnly Property TargetRows As List(Of TableTargetRangeRow)
        Get
          Return Me._TargetRows
        End Get
      End Property

      Friend ReadOnly Property HadMergedCellsAtInitialization As Boolean
        Get
          Return Me._HadMergedCellsAtInitialization
        End Get
      End Property

      Private Sub New(ByVal pSheet As Worksheet, ByVal pFirstRowIndex As Integer, ByVal pFirstColumnIndex As Integer, ByVal pHadMergedCellsAtInitialization As Boolean)
        MyBase.New()

        Me._Sheet = pSheet
        Me._FirstRowIndex = pFirstRowIndex
        Me._FirstColumnIndex = pFirstColumnIndex
        Me._HadMergedCellsAtInitialization = pHadMergedCellsAtInitialization
      End Sub

      ''' <summary>
      ''' Builds one TableTargetRangeRow per table row, pFirstRowIndex to pFirstRowIndex + pRowCount
      ''' - 1, and then checks the rows for merged cells. A row count of 0 gives an empty range, and
      ''' any later lookup on it raises an index error.
      ''' </summary>
      Friend Shared Function FromRange(ByVal pSheet As Worksheet, ByVal pFirstRowIndex As Integer, ByVal pRowCount As Integer, ByVal pFirstColumnIndex As Integer, ByVal pColumnCount As Integer) As TableTargetRange
        Dim lRows As New List(Of TableTargetRangeRow)
        Dim lHadMergedCellsAtInitialization As Boolean = False

        For lRowIndex As Integer = pFirstRowIndex To pFirstRowIndex + pRowCount - 1
          lRows.Add(TableTargetRangeRow.FromRange(pSheet, lRowIndex, pFirstColumnIndex, pColumnCount))
        Next

        For Each lRow As TableTargetRangeRow In lRows
          If lRow.HasMergedCell Then
            lHadMergedCellsAtInitialization = True
            Exit For
          End If
        Next

        Dim lTargetRange As New TableTargetRange(pSheet, pFirstRowIndex, pFirstColumnIndex, lHadMergedCellsAtInitialization)
        lTargetRange.TargetRows.AddRange(lRows)

        Return lTargetRange
      End Function

      Friend Function GetEffectiveCell(ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer) As Cell
        ' pRowIndex and pColumnIndex are offsets inside the table. The row offset is added to the
        ' first sheet row, the column offset is translated through that row's map, and the cell is
        ' fetched by its A1 name.
        Return Me.Sheet.Cells(CellsHelper.CellIndexToName(Me.FirstRowIndex + pRowIndex, Me.TargetRows(pRowIndex).GetEffectiveColumnIndex(pColumnIndex)))
      End Function

      ''' <summary>
      ''' Returns all cells that one logical cell covers in its row. For a cell inside a merged area
      ''' spanning columns C to E these are the cells C, D and E of this same row; otherwise it is
      ''' just the one cell. Only the current row is taken even when the merged area spans several
      ''' rows, so styles applied through this reach the full width of the area but not its full
      ''' height.
      ''' </summary>
      Friend Function GetEffectiveCells(ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer) As IEnumerable(Of Cell)
        Dim lCell As Cell = Nothing
        Dim lCells As New List(Of Cell)

        lCell = Me.GetEffectiveCell(pRowIndex, pColumnIndex)

        If lCell Is Nothing = False Then
          If lCell.IsMerged Then
            Dim lMergedRange As Range = lCell.GetMergedRange
            For lColumnIndex As Integer = lMergedRange.FirstColumn To lMergedRange.FirstColumn + lMergedRange.ColumnCount - 1
              lCells.Add(Me.Sheet.Cells(CellsHelper.CellIndexToName(Me.FirstRowIndex + pRowIndex, lColumnIndex)))
            Next
            lMergedRange = Nothing
          Else
            lCells.Add(lCell)
          End If
        End If

        Return lCells
      End Function

      Friend Function GetEffectiveColumnIndex(ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer) As Integer
        Return Me.TargetRows(pRowIndex).GetEffectiveColumnIndex(pColumnIndex)
      End Function

    End Class

    ''' <summary>
    ''' Per-row cache from a 0-based logical column offset to the actual sheet column index.
    ''' </summary>
    Private Class TableTargetRangeRow

      Private _Sheet As Worksheet = Nothing
      Private _RowIndex As Integer = Integer.MinValue
      Private _EffectiveColumnIndicesByColumnIndex As New Dictionary(Of Integer, Integer)

      Private ReadOnly Property Sheet As Worksheet
        Get
          Return Me._Sheet
        End Get
      End Property

      Private ReadOnly Property RowIndex As Integer
        Get
          Return Me._RowIndex
        End Get
      End Property

      Private ReadOnly Property EffectiveColumnIndicesByColumnIndex As Dictionary(Of Integer, Integer)
        Get
          Return Me._EffectiveColumnIndicesByColumnIndex
        End Get
      End Property

      Private Sub New(ByVal pSheet As Worksheet, ByVal pRowIndex As Integer)
        MyBase.New()

        Me._Sheet = pSheet
        Me._RowIndex = pRowIndex
      End Sub

      ''' <summary>
      ''' Computes the map for offsets 0 to pColumnCount - 1 at once, so merges made on the sheet
      ''' afterwards do not change it.
      ''' </summary>
      Friend Shared Function FromRange(ByVal pSheet As Worksheet, ByVal pRowIndex As Integer, ByVal pFirstColumnIndex As Integer, ByVal pColumnCount As Integer) As TableTargetRangeRow
        Dim lRow As New TableTargetRangeRow(pSheet, pRowIndex)

        For lColumnIndex As Integer = 0 To pColumnCount - 1
          lRow.EffectiveColumnIndicesByColumnIndex.Add(lColumnIndex, MicrosoftExcelWorkbook.GetEffectiveColumnIndex(pSheet, pRowIndex, pFirstColumnIndex, lColumnIndex))
        Next

        Return lRow
      End Function

      ''' <summary>
      ''' CheckCell can return Nothing for a position without a cell; such positions count as not
      ''' merged.
      ''' </summary>
      Friend Function HasMergedCell() As Boolean
        Dim lMergedCell As Cell = Nothing

        For Each lTargetColumnIndex As Integer In Me.EffectiveColumnIndicesByColumnIndex.Values
          lMergedCell = Me.Sheet.Cells.CheckCell(Me.RowIndex, lTargetColumnIndex)
          If lMergedCell Is Nothing = False Then
            If lMergedCell.IsMerged Then Return True
          End If
        Next

        Return False
      End Function

      Friend Function GetEffectiveColumnIndex(ByVal pColumnIndex As Integer) As Integer
        Return Me.EffectiveColumnIndicesByColumnIndex(pColumnIndex)
      End Function

    End Class

    Friend Enum MicrosoftExcelWorkbookPageSetupArea As Byte
      Header
      Footer
    End Enum

    Friend Enum MicrosoftExcelWorkbookPageSetupAreaSection
      Left
      Center
      Right
    End Enum

    Friend Enum MicrosoftExcelWorkbookPageSetupAreaType As Byte
      Normal
      FirstPage
      EvenPage
    End Enum

    ''' <summary>
    ''' How SetCellContentToTable makes room for a table's rows below the anchor cell. Overwrite has
    ''' no case there, so the table simply writes over whatever rows already follow.
    ''' </summary>
    Friend Enum MicrosoftExcelWorkbookDataTableRowInsertionMode As Byte
      Overwrite
      InsertRows
      InsertCells
      CopyRows
      CopyBodyRows
    End Enum

    Friend Enum MicrosoftExcelWorkbookDataTableInsertionMode As Byte
      WriteToWorksheet
      FillMsoChart
    End Enum

#End Region

#Region "Construction"

    ''' <summary>
    ''' The wrapped library workbook. Every member reads it through the Workbook property, and
    ''' nothing replaces it after construction.
    ''' </summary>
    Private _Workbook As Workbook = Nothing

    Private ReadOnly Property Workbook As Workbook
      Get
        Return Me._Workbook
      End Get
    End Property

    Friend Sub New()
      MyBase.New()

      Me._Workbook = New Workbook
    End Sub

    ''' <summary>
    ''' Loading from a file or from bytes also runs InitializePictures, so that tagged images become
    ''' findable by their alternative text; the parameterless constructor does not call it.
    ''' </summary>
    Friend Sub New(ByVal pFilePath As String)
      MyBase.New()

      Me._Workbook = New Workbook(pFilePath)
      Me.InitializePictures()
    End Sub

    Friend Sub New(ByVal pContent As Byte())
      MyBase.New()

      ' The stream is disposed right after loading, so the workbook must have read everything it
      ' needs inside its constructor.
      Using lStream As New MemoryStream(pContent)
        Me._Workbook = New Workbook(lStream)
      End Using
      Me.InitializePictures()
    End Sub

    ''' <summary>
    ''' Disposes the library workbook; Dispose forwards here as well.
    ''' </summary>
    Friend Sub Close()
      Me.Workbook.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the complete converted content in one go via GetContent, so the same recalculation,
    ''' text restoration and conversion apply as for in-memory export. File.WriteAllBytes replaces
    ''' an existing file.
    ''' </summary>
    Friend Sub SaveAs(ByVal pFilePath As String, ByVal pFileType As FileType)
      System.IO.File.WriteAllBytes(pFilePath, Me.GetContent(pFileType))
    End Sub

#End Region

#Region "Content"

    ''' <summary>
    ''' PDF export settings: pages follow the sheets' own page setup rather than one page per sheet,
    ''' streams use Flate compression, and no compliance level is requested.
    ''' </summary>
    Private Function GetPdfSaveOptions() As PdfSaveOptions
      Dim lOptions As New PdfSaveOptions

      lOptions.OnePagePerSheet = False
      lOptions.PdfCompression = Aspose.Cells.Rendering.PdfCompressionCore.Flate
      lOptions.Compliance = Aspose.Cells.Rendering.PdfCompliance.None
      lOptions.OptimizationType = Aspose.Cells.Rendering.PdfOptimizationType.Standard

      Return lOptions
    End Function

    ''' <summary>
    ''' Converts the workbook to the requested format and returns its bytes. It first recalculates
    ''' via Update and then undoes the GetSafeText escaping in the workbook held by this instance,
    ''' not in a copy, so the restored text stays after the call. Only the listed file types are
    ''' accepted and any other throws. PNG returns from inside its own branch; every other branch
    ''' falls through to the final ToArray.
    ''' </summary>
    Friend Function GetContent(ByVal pFileType As FileType) As Byte()
      Dim lSaveOptions As HtmlSaveOptions = Nothing
      Dim lImageOrPrintOptions As Aspose.Cells.Rendering.ImageOrPrintOptions = Nothing
      Dim lImages As New List(Of Image)
      Dim lImageWidth As Integer = 0
      Dim lImageHeight As Integer = 0
      Dim lCombinedImage As Image = Nothing
      Dim lDestinationY As Integer = 0

      Me.Update()

      For Each lSheet As Worksheet In Me.Workbook.Worksheets
        For Each lCell As Cell In lSheet.Cells
          ' Only cells whose Formula is a non-null empty string and whose value is a String are
          ' restored; all other cells keep their value.
          If lCell.Formula Is Nothing = False AndAlso lCell.Formula = String.Empty Then
            If lCell.Value Is Nothing = False Then
              If TypeOf lCell.Value Is String Then
                lCell.Value = GetOriginalText(lCell.Value.ToString)
              End If
            End If
          End If
        Next
      Next

      Using lContentStream As New MemoryStream
        Select Case pFileType
          Case FileType.AdobePdfDocument
            ' PDF is produced from a reloaded xlsx copy, so AutoFitRows, which changes row
            ' heights, affects only the copy. The culture setting is assigned explicitly so the
            ' copy formats numbers and dates with this workbook's culture.
            Using lTempContentStream As MemoryStream = Me.GetContentStream, lTempWorkbook As New Workbook(lTempContentStream)
              For Each lSheet As Worksheet In lTempWorkbook.Worksheets
                lSheet.AutoFitRows(True)
              Next
              lTempWorkbook.Settings.CultureInfo = Me.Workbook.Settings.CultureInfo

              lTempWorkbook.Save(lContentStream, Me.GetPdfSaveOptions)
            End Using
          Case FileType.MicrosoftExcelWorkbook
            Me.Workbook.Save(lContentStream, SaveFormat.Xlsx)
          Case FileType.MicrosoftExcelMacroEnabledWorkbook
            Me.Workbook.Save(lContentStream, SaveFormat.Xlsm)
          Case FileType.HtmlDocument
            lSaveOptions = New HtmlSaveOptions
            lSaveOptions.ExportHiddenWorksheet = False
            lSaveOptions.ExportImagesAsBase64 = True
            lSaveOptions.ExportPageFooters = True
            lSaveOptions.ExportPageHeaders = True
            lSaveOptions.SaveAsSingleFile = True
            Me.Workbook.Save(lContentStream, lSaveOptions)
          ' Renders each visible sheet to one image, with all columns and only the used area on a
          ' single page at 96 dpi, then stacks the images vertically into one PNG. Hidden sheets
          ' are skipped.
          Case FileType.PngImage
            lImageOrPrintOptions = New Aspose.Cells.Rendering.ImageOrPrintOptions
            With lImageOrPrintOptions
              .VerticalResolution = 96
              .HorizontalResolution = 96
              .AllColumnsInOnePagePerSheet = True
              .OnlyArea = True
              .OnePagePerSheet = True
            End With

            For Each lSheet As Worksheet In Me.Workbook.Worksheets
              If lSheet.VisibilityType = VisibilityType.Visible Then
                Using lSheetContentStream As New MemoryStream
                  Dim lSheetRenderer As New Aspose.Cells.Rendering.SheetRender(lSheet, lImageOrPrintOptions)
                  ' Page index 0 is the only page requested; with OnePagePerSheet that page holds
                  ' the whole sheet.
                  lSheetRenderer.ToImage(0, lSheetContentStream)
                  lSheetRenderer.Dispose()
                  Using lStreamImage As Image = Image.FromStream(lSheetContentStream)
                    ' Image.FromStream keeps the image bound to its stream, so it is copied into a
                    ' new Bitmap before the stream is disposed.
                    lImages.Add(New Bitmap(lStreamImage))
                  End Using
                End Using
              End If
            Next

            ' The combined size is the widest sheet image by the summed heights. Example: 800x600
            ' and 1000x400 give 1000x1000, with the second image drawn at y = 600. With no visible
            ' sheet both sizes stay 0, and the Bitmap constructor rejects a zero size.
            lImageWidth = 0
            lImageHeight = 0
            For Each lImage As Image In lImages
              lImageHeight += lImage.Height
              If lImage.Width > lImageWidth Then
                lImageWidth = lImage.Width
              End If
            Next

            ' Each sheet image is drawn at the left edge, so narrower sheets leave the area to
            ' their right as the bitmap's initial transparent pixels. Each source image is
            ' disposed as soon as it has been drawn.
            lCombinedImage = New Bitmap(lImageWidth, lImageHeight)
            lDestinationY = 0
            Using lGraphics As Graphics = Graphics.FromImage(lCombinedImage)
              For Each lImage As Image In lImages
                lGraphics.DrawImage(lImage, 0, lDestinationY)
                lDestinationY += lImage.Height
                lImage.Dispose()
              Next
            End Using

            Using lImageStream As New MemoryStream
              lCombinedImage.Save(lImageStream, System.Drawing.Imaging.ImageFormat.Png)
              lCombinedImage.Dispose()
              Return lImageStream.ToArray
            End Using
          Case Else
            Throw New Exception("A Microsoft Excel Workbook cannot be converted to file type '" & pFileType.ToString & "'.")
        End Select
        ' Reached by every branch except PNG, which returns its own array.
        Return lContentStream.ToArray
      End Using
    End Function

    ''' <summary>
    ''' Returns an xlsx copy of the current state after recalculation; the caller owns the stream
    ''' and disposes it.
    ''' </summary>
    Private Function GetContentStream() As MemoryStream
      Dim lContentStream As New MemoryStream

      Me.Update()
      Me.Workbook.Save(lContentStream, SaveFormat.Xlsx)

      Return lContentStream
    End Function

    ''' <summary>
    ''' Recalculates all formulas, then refreshes and recalculates the pivot tables, so that
    ''' exported or rendered values match the cell data.
    ''' </summary>
    Private Sub Update()
      Me.Workbook.CalculateFormula()

      For Each lSheet As Worksheet In Me.Workbook.Worksheets
        For Each lPivotTable As PivotTable In lSheet.PivotTables
          ' Pivot tables with a source data connection are left as they are; only the others are
          ' refreshed and then recalculated, in that order.
          If lPivotTable.GetSourceDataConnections Is Nothing Then
            lPivotTable.RefreshData()
            lPivotTable.CalculateData()
          End If
        Next
      Next
    End Sub

    ''' <summary>
    ''' Renders the first worksheet as a PNG at 15 dpi, which gives a small image.
    ''' </summary>
    Friend Function GetThumbnail() As Image
      Return Me.RenderWorksheet(1, FileType.PngImage, 15)
    End Function

#End Region

#Region "Append"

    ''' <summary>
    ''' Merges the other workbook's sheets into this one through the library's Combine. The other
    ''' wrapper is left open and stays with the caller.
    ''' </summary>
    Friend Sub Append(ByVal pWorkbook As MicrosoftExcelWorkbook)
      Me.Workbook.Combine(pWorkbook.Workbook)
    End Sub

    Friend Sub Append(ByVal pContent As Byte())
      ' Loads the bytes into a temporary wrapper, which also runs InitializePictures on it,
      ' combines that wrapper into this one, and disposes it at the end of the Using block.
      Using lWorkbook As New MicrosoftExcelWorkbook(pContent)
        Me.Append(lWorkbook)
      End Using
    End Sub

#End Region

#Region "Security"

    ''' <summary>
    ''' The encryption provider and a 128-bit key length are set first, and then the password.
    ''' </summary>
    Friend Sub SetPassword(ByVal pPassword As String)
      Me.Workbook.SetEncryptionOptions(EncryptionType.StrongCryptographicProvider, 128)
      Me.Workbook.Settings.Password = pPassword
    End Sub

#End Region

#Region "Image"

    ''' <summary>
    ''' Lists the same five types that GetContent accepts; both lists have to change together when a
    ''' format is added.
    ''' </summary>
    Friend Shared Function GetSupportedOutputFileTypes() As FileType()
      Return New FileType() {FileType.MicrosoftExcelWorkbook, FileType.MicrosoftExcelMacroEnabledWorkbook, FileType.AdobePdfDocument, FileType.HtmlDocument, FileType.PngImage}
    End Function

#End Region

#Region "Print"

    ''' <summary>
    ''' Prints through the library's workbook renderer to the named printer without a status dialog.
    ''' A custom paper source, if requested, is applied to every page through the page settings
    ''' callback. For a page range, FromPage must be at least 1, ToPage is clamped to the rendered
    ''' page count, and a FromPage above ToPage throws.
    ''' </summary>
    Friend Sub Print(ByVal pSettings As Printing.PrintSettings)
      Dim lPaperSource As PaperSource = Nothing
      Dim lPrintOptions As New Aspose.Cells.Rendering.ImageOrPrintOptions
      Dim lSheetRender As Aspose.Cells.Rendering.WorkbookRender = Nothing
      Dim lPrinterSettings As PrinterSettings = Nothing

      lPrintOptions.PrintWithStatusDialog = False

      If pSettings.UseCustomPaperSource = True Then
        lPaperSource = Printing.Printer.GetPaperSource(pSettings.PrinterName, pSettings.PaperSourceName)
        lPrintOptions.CustomQueryPageSettingsEventHandler = Sub(pSender As Object, pArgs As QueryPageSettingsEventArgs)
                                                              pArgs.PageSettings.PaperSource = lPaperSource
                                                            End Sub
      End If

      lSheetRender = New Aspose.Cells.Rendering.WorkbookRender(Me.Workbook, lPrintOptions)
      lPrinterSettings = pSettings.ToPrinterSettings

      ' Example: pages 3 to 10 on a 6-page workbook set ToPage to 6, so the renderer gets
      ' PageIndex 2 and PageCount 4. Pages 8 to 10 on the same workbook also clamp ToPage to 6 and
      ' then throw, because 8 is above 6.
      If lPrinterSettings.PrintRange = PrintRange.SomePages Then
        If lPrinterSettings.FromPage < 1 Then
          Throw New Exception("The from page number must be 1 or greater than 1.")
        End If

        If lPrinterSettings.ToPage > lSheetRender.PageCount Then
          lPrinterSettings.ToPage = lSheetRender.PageCount
        End If

        If lPrinterSettings.FromPage > lPrinterSettings.ToPage Then
          Throw New Exception("The from page number must be less than or equal to the to page number.")
        End If
      End If

      ' Converts the 1-based inclusive range into the renderer's 0-based start index and page
      ' count.
      If lPrinterSettings.PrintRange = PrintRange.SomePages Then
        lPrintOptions.PageIndex = lPrinterSettings.FromPage - 1
        lPrintOptions.PageCount = lPrinterSettings.ToPage - lPrinterSettings.FromPage + 1
      End If

      lSheetRender.ToPrinter(pSettings.PrinterName)
    End Sub

#End Region

#Region "Worksheet"

    ''' <summary>
    ''' Linear scan over all sheets by UniqueId; HasWorksheet below performs the same test.
    ''' </summary>
    Friend Function ContainsWorksheet(ByVal pId As String) As Boolean
      For Each lSheet As Worksheet In Me.Workbook.Worksheets
        If lSheet.UniqueId = pId Then Return True
      Next

      Return False
    End Function

    Friend Function GetWorksheetCount() As Integer
      Return Me.Workbook.Worksheets.Count
    End Function

    Friend Function GetWorksheetId(ByVal pIndex As Integer) As String
      Return Me.Workbook.Worksheets(pIndex).UniqueId
    End Function

    Friend Function GetWorksheetIds() As IEnumerable(Of String)
      Dim lSheetIds As New List(Of String)

      For Each lSheet As Worksheet In Me.Workbook.Worksheets
        lSheetIds.Add(lSheet.UniqueId)
      Next

      Return lSheetIds
    End Function

    Friend Function HasWorksheet(ByVal pId As String)
      For Each lSheet As Worksheet In Me.Workbook.Worksheets
        If lSheet.UniqueId = pId Then Return True
      Next

      Return False
    End Function

    ''' <summary>
    ''' Central lookup for every sheet-based operation. An unknown Id throws instead of returning
    ''' Nothing, so a stale reference stops the operation with this message.
    ''' </summary>
    Friend Function GetWorksheet(ByVal pId As String) As Worksheet
      For Each lSheet As Worksheet In Me.Workbook.Worksheets
        If lSheet.UniqueId = pId Then Return lSheet
      Next

      Throw New Exception("A worksheet with ID '" & pId & "' does not exist.")
    End Function

    ''' <summary>
    ''' 0-based position of the sheet in the Worksheets collection; an unknown Id throws, as in
    ''' GetWorksheet.
    ''' </summary>
    Friend Function GetWorksheetIndex(ByVal pId As String) As Integer
      For lWorksheetIndex As Integer = 0 To Me.Workbook.Worksheets.Count - 1
        If Me.Workbook.Worksheets(lWorksheetIndex).UniqueId = pId Then Return lWorksheetIndex
      Next

      Throw New Exception("A worksheet with ID '" & pId & "' does not exist.")
    End Function

    Friend Sub DeleteWorksheet(ByVal pId As String)
      Me.Workbook.Worksheets.RemoveAt(Me.GetWorksheetIndex(pId))
    End Sub

    ''' <summary>
    ''' AddCopy appends the copy and returns its index. The copy is then moved to
    ''' pClonedWorksheetIndex, so the name is set afterwards through that target index, which by
    ''' then holds the copy.
    ''' </summary>
    Friend Sub CloneWorksheet(ByVal pWorksheetId As String, ByVal pClonedWorksheetIndex As Integer, ByVal pClonedWorksheetName As String)
      Dim lWorksheetIndex As Integer = Me.Workbook.Worksheets.AddCopy(Me.GetWorksheetIndex(pWorksheetId))
      Me.Workbook.Worksheets(lWorksheetIndex).MoveTo(pClonedWorksheetIndex)
      Me.Workbook.Worksheets(pClonedWorksheetIndex).Name = pClonedWorksheetName
    End Sub

    Friend Function GetWorksheetName(ByVal pWorksheetId As String) As String
      Return Me.GetWorksheet(pWorksheetId).Name
    End Function

    Friend Sub SetWorksheetName(ByVal pWorksheetId As String, ByVal pName As String)
      Me.GetWorksheet(pWorksheetId).Name = pName
    End Sub

    ''' <summary>
    ''' pWorksheetNumber is 1-based. The new wrapper's workbook already has a sheet at index 0,
    ''' which receives a copy of the source sheet and then its name.
    ''' </summary>
    Friend Function ExtractWorksheet(ByVal pWorksheetNumber As Integer) As MicrosoftExcelWorkbook
      Dim lWorkbook As New MicrosoftExcelWorkbook

      lWorkbook.GetWorksheet(lWorkbook.GetWorksheetId(0)).Copy(Me.GetWorksheet(Me.GetWorksheetId(pWorksheetNumber - 1)))
      lWorkbook.GetWorksheet(lWorkbook.GetWorksheetId(0)).Name = Me.GetWorksheet(Me.GetWorksheetId(pWorksheetNumber - 1)).Name

      Return lWorkbook
    End Function

    ''' <summary>
    ''' Renders page 0 of the sheet at the 1-based pWorksheetNumber after recalculation. Only BMP,
    ''' PNG and JPEG are accepted, and the same dpi is used in both directions.
    ''' </summary>
    Friend Function RenderWorksheet(ByVal pWorksheetNumber As Integer, ByVal pFileType As FileType, ByVal pDpi As Int16) As Image
      Dim lImageOrPrintOptions As New Aspose.Cells.Rendering.ImageOrPrintOptions

      Me.Update()

      With lImageOrPrintOptions
        Select Case pFileType
          Case FileType.BmpImage
            .ImageType = Aspose.Cells.Drawing.ImageType.Bmp
          Case FileType.PngImage
            .ImageType = Aspose.Cells.Drawing.ImageType.Png
          Case FileType.JpegImage
            .ImageType = Aspose.Cells.Drawing.ImageType.Jpeg
          Case Else
            Throw New Exception("The file type " & pFileType.ToString & " not supported when rendering a Microsoft Excel Workbook sheet to an image!")
        End Select

        .HorizontalResolution = pDpi
        .VerticalResolution = pDpi
      End With

      ' The renderer returns only the first page as an image; later pages of the sheet are not
      ' rendered.
      Return New Aspose.Cells.Rendering.SheetRender(Me.Workbook.Worksheets(pWorksheetNumber - 1), lImageOrPrintOptions).ToImage(0)
    End Function

    Public Function GetActiveWorksheetIndex() As Integer
      Return Me.Workbook.Worksheets.ActiveSheetIndex
    End Function

    ''' <summary>
    ''' 0-based index into Worksheets, read and written directly on the library's ActiveSheetIndex.
    ''' </summary>
    Public Sub SetActiveWorksheetIndex(ByVal pIndex As Integer)
      Me.Workbook.Worksheets.ActiveSheetIndex = pIndex
    End Sub

#End Region

#Region "Culture"

    Friend Sub SetCulture(ByVal pCulture As System.Globalization.CultureInfo)
      Me.Workbook.Settings.CultureInfo = pCulture
    End Sub

#End Region

#Region "Cell operations"

    ''' <summary>
    ''' Addresses the cell by its A1 name built from a 0-based row and column, so row 1, column 2
    ''' gives C2. The library's indexer returns a cell object even for an empty position.
    ''' </summary>
    Private Function GetCell(ByVal pWorksheetId As String, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer) As Cell
      Return Me.GetWorksheet(pWorksheetId).Cells(CellsHelper.CellIndexToName(pRowIndex, pColumnIndex))
    End Function

    Private Function GetCell(ByVal pReference As WorkbookCellReference) As Cell
      Return Me.GetCell(pReference.WorksheetId, pReference.RowIndex, pReference.ColumnIndex)
    End Function

    ''' <summary>
    ''' Inclusive test against all four bounds of the area.
    ''' </summary>
    Private Function IsPartOfCellArea(ByVal pCell As Cell, ByVal pArea As CellArea) As Boolean
      If pCell.Column < pArea.StartColumn Then
        Return False
      ElseIf pCell.Column > pArea.EndColumn Then
        Return False
      ElseIf pCell.Row < pArea.StartRow Then
        Return False
      ElseIf pCell.Row > pArea.EndRow Then
        Return False
      Else
        Return True
      End If
    End Function

#Region "Merge cells"

    Private Sub MergeCellsVertically(ByVal pCellReference As WorkbookCellReference, ByVal pMergedCellCount As Integer)
      Me.MergeCellsVertically(pCellReference.WorksheetId, pCellReference.RowIndex, pCellReference.ColumnIndex, pMergedCellCount)
    End Sub

    ''' <summary>
    ''' Merges pMergedCellCount rows downward from the given cell, one column wide. The horizontal
    ''' variant below merges one row across pMergedCellCount columns.
    ''' </summary>
    Private Sub MergeCellsVertically(ByVal pWorksheetId As String, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer, ByVal pMergedCellCount As Integer)
      Me.GetWorksheet(pWorksheetId).Cells.Merge(pRowIndex, pColumnIndex, pMergedCellCount, 1)
    End Sub

    Private Sub MergeCellsHorizontally(ByVal pCellReference As WorkbookCellReference, ByVal pMergedCellCount As Integer)
      Me.MergeCellsHorizontally(pCellReference.WorksheetId, pCellReference.RowIndex, pCellReference.ColumnIndex, pMergedCellCount)
    End Sub

    Private Sub MergeCellsHorizontally(ByVal pWorksheetId As String, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer, ByVal pMergedCellCount As Integer)
      Me.GetWorksheet(pWorksheetId).Cells.Merge(pRowIndex, pColumnIndex, 1, pMergedCellCount)
    End Sub

    ''' <summary>
    ''' Copies horizontal merges from one row to another. Each merged area whose leftmost column
    ''' lies in pFromColumnIndex to pToColumnIndex is created again in the target row with the same
    ''' column count, one row high. The vertical extent of the source merge is not carried over.
    ''' </summary>
    Private Sub ReplicateHorizontalMerges(ByVal pWorksheetId As String, ByVal pFromRowIndex As Integer, ByVal pToRowIndex As Integer, ByVal pFromColumnIndex As Integer, ByVal pToColumnIndex As Integer)
      Dim lFromRow As Row = Nothing
      Dim lToRow As Row = Nothing
      Dim lCell As Cell = Nothing

      With Me.GetWorksheet(pWorksheetId)
        lFromRow = .Cells.Rows(pFromRowIndex)
        lToRow = .Cells.Rows(pToRowIndex)
        For lColumnIndex As Integer = pFromColumnIndex To pToColumnIndex
          lCell = lFromRow.GetCellOrNull(lColumnIndex)
          If lCell Is Nothing = False Then
            If lCell.IsMerged Then
              ' Testing for the leftmost column makes each merged area replicate once, not once
              ' for every column it covers.
              If lCell.GetMergedRange.FirstColumn = lColumnIndex Then
                Me.MergeCellsHorizontally(pWorksheetId, pToRowIndex, lColumnIndex, lCell.GetMergedRange.ColumnCount)
              End If
            End If
          End If
        Next
      End With
    End Sub

#End Region

#Region "Insert table range cells"

    ''' <summary>
    ''' Makes room for a table by inserting cells only inside the table's columns instead of whole
    ''' rows, so content beside the table stays in place. A range one row high is inserted for every
    ''' table row after the first, shifting the cells below it down. Each merged area that starts on
    ''' the anchor row and overlaps the table's columns is merged again in the new row.
    ''' </summary>
    Friend Sub InsertTableRangeCells(ByVal pWorksheetId As String, ByVal pRowIndex As Integer, ByVal pColumnIndex As Integer, ByVal pColumnCount As Integer, ByVal pRowCount As Integer)
      Dim lReferenceColumnIndex As Integer = 0
      Dim lSheet As Worksheet = Nothing
      Dim lEffectiveMergedAreas As New List(Of CellArea)

      lSheet = Me.GetWorksheet(pWorksheetId)
      ' The last sheet column of the table is the effective column of offset pColumnCount - 1, so
      ' merged areas on the anchor row widen the inserted range.
      lReferenceColumnIndex = GetEffectiveColumnIndex(lSheet, pRowIndex, pColumnIndex, pColumnCount - 1)

      ' Captured before any insertion. Only areas starting on the anchor row count, and an area
      ' that overlaps the table columns only partly is merged again at its full width.
      For Each lMergedArea As CellArea In lSheet.Cells.GetMergedAreas
        If lMergedArea.StartRow = pRowIndex AndAlso lMergedArea.EndColumn >= pColumnIndex AndAlso lMergedArea.StartColumn <= lReferenceColumnIndex Then
          lEffectiveMergedAreas.Add(lMergedArea)
        End If
      Next

      ' Example: pRowCount 3 at row 5 inserts at rows 6 and 7, each time shifting the cells below
      ' down by one, inside the table columns only.
      For lRowOffset As Integer = 1 To pRowCount - 1
        lSheet.Cells.InsertRange(CellArea.CreateCellArea(pRowIndex + lRowOffset, pColumnIndex, pRowIndex + lRowOffset, lReferenceColumnIndex), 1, ShiftType.Down, True)
        For Each lMergedArea As CellArea In lEffectiveMergedAreas
          lSheet.Cells.Merge(pRowIndex + lRowOffset, lMergedArea.StartColumn, 1, lMergedArea.EndColumn - lMergedArea.StartColumn + 1)
        Next
      Next
    End Sub

#End Region

#Region "Insert rows"

    Friend Function GetRowCount(ByVal pWorksheetId As String) As Integer
      Return Me.GetWorksheet(pWorksheetId).Cells.Rows.Count
    End Function

    ''' <summary>
    ''' The True argument asks the library to update references, such as formulas, that point to the
    ''' shifted rows.
    ''' </summary>
    Friend Sub InsertRows(ByVal pWorksheetId As String, ByVal pRowIndex As Integer, ByVal pCount As Integer)
      Me.GetWorksheet(pWorksheetId).Cells.InsertRows(pRowIndex, pCount, True)
    End Sub

    ''' <summary>
    ''' Pictures whose upper-left anchor lies in the deleted rows are removed first. ToList takes a
    ''' snapshot, so deleting shapes does not disturb the loop. Pictures anchored above the range
    ''' that reach into it stay.
    ''' </summary>
    Friend Sub DeleteRows(ByVal pWorksheetId As String, ByVal pRowIndex As Integer, ByVal pCount As Integer)
      For Each lPicture As Aspose.Cells.Drawing.Picture In Me.GetWorksheet(pWorksheetId).Pictures.ToList
        If lPicture.UpperLeftRow >= pRowIndex AndAlso lPicture.UpperLeftRow <= pRowIndex + pCount - 1 Then
          Me.GetWorksheet(pWorksheetId).Shapes.DeleteShape(lPicture)
        End If
      Next
      Me.GetWorksheet(pWorksheetId).Cells.DeleteRows(pRowIndex, pCount, True)
    End Sub

    ''' <summary>
    ''' After copying, each horizontal page break on the copied source rows is added again at the
    ''' same offset from the target. From row 5 to row 20, a break at row
    ''' 8 adds one at row 23. ToList keeps the added breaks out of this loop.
    ''' </summary>
    Friend Sub CopyRows(ByVal pWorksheetId As String, ByVal pFromRowIndex As Integer, ByVal pToRowIndex As Integer, ByVal pCount As Integer)
      Dim lWorksheet As Worksheet = Nothing
      Dim lMergedRowIndices As New List(Of Integer)

      lWorksheet = Me.GetWorksheet(pWorksheetId)
      ' Source and target are the same sheet's cells collection, so this copies rows within one
      ' sheet.
      Me.GetWorksheet(pWorksheetId).Cells.CopyRows(lWorksheet.Cells, pFromRowIndex, pToRowIndex, pCount)
      For Each lHorizontalPageBreak As HorizontalPageBreak In lWorksheet.HorizontalPageBreaks.ToList
        If lHorizontalPageBreak.Row >= pFromRowIndex AndAlso lHorizontalPageBreak.Row < pFromRowIndex + pCount Then
          lWorksheet.HorizontalPageBreaks.Add(pToRowIndex + (lHorizontalPageBreak.Row - pFromRowIndex))
        End If
      Next
    End Sub

#End Region

#Region "Get column count"

    ''' <summary>
    ''' MaxColumn is the 0-based index of the last used column, so adding 1 turns it into a count.
    ''' </summary>
    Friend Function GetColumnCount(ByVal pWorksheetId As String) As Integer
      Return Me.GetWorksheet(pWorksheetId).Cells.MaxColumn + 1
    End Function

#End Region

#Region "Effective column index"

    ''' <summary>
    ''' Translates a logical column offset into a sheet column on one row, where every merged area
    ''' counts as a single column. Walking right from pStartColumnIndex, a cell that is merged but
    ''' is not the first column of its merged area is skipped without being counted. Example: merged
    ''' C to E, start at B (1), offset 2: B counts 1, C counts 2, D and E are skipped, F counts 3,
    ''' so column 5 is returned.
    ''' </summary>
    Private Shared Function GetEffectiveColumnIndex(ByVal pSheet As Worksheet, ByVal pRowIndex As Integer, ByVal pStartColumnIndex As Integer, ByVal pColumnOffset As Integer)
      Dim lCell As Cell = Nothing
      Dim lCurrentColumnIndex As Integer = Integer.MinValue
      Dim lEffectiveIndex As Integer = Integer.MinValue
      Dim lTargetEffectiveIndex As Integer = pColumnOffset + 1

      Try
        With pSheet.Cells.Rows(pRowIndex)
          lEffectiveIndex = 0
          lCurrentColumnIndex = pStartColumnIndex
          Do
            lCell = .GetCellOrNull(lCurrentColumnIndex)
            If lCell Is Nothing = False Then
              If lCell.IsMerged Then
                ' Only the leading column of a merged area counts; its trailing columns are
                ' stepped over.
                If lCurrentColumnIndex <> lCell.GetMergedRange.FirstColumn Then
                  lCurrentColumnIndex += 1
                  Continue Do
                End If
              End If
            End If
            lEffectiveIndex += 1

            ' pColumnOffset is 0-based, so the target count is pColumnOffset + 1, and offset 0
            ' stops on the first counted column.
            If lEffectiveIndex = lTargetEffectiveIndex Then
              Exit Do
            Else
              lCurrentColumnIndex += 1
            End If
          Loop
        End With
      Catch ex As Exception
        Debugger.Break()
      End Try

      Return lCurrentColumnIndex
    End Function

#End Region

#Region "Delete range"

    ''' <summary>
    ''' Clears the cells of a range given as an address string without shifting other cells; an
    ''' empty address does nothing. The end indices are inclusive, so a range starting at row 1 with
    ''' 4 rows ends at row 4.
    ''' </summary>
    Private Sub DeleteRange(ByVal pWorksheetId As String, ByVal pAddress As String)
      Dim lRange As Range = Nothing

      If pAddress = String.Empty = False Then
        With Me.GetWorksheet(pWorksheetId).Cells
          lRange = .CreateRange(pAddress)
          .DeleteRange(lRange.FirstRow, lRange.FirstColumn, lRange.FirstRow + lRange.RowCount - 1, lRange.FirstColumn + lRange.ColumnCount - 1, ShiftType.None)
        End With
      End If
    End Sub

#End Region

#Region "Chart"

    Private Function GetChart(ByVal pReference As WorkbookChartReference) As Chart
      Return Me.GetChart(pReference.WorksheetId, pReference.ChartShapeId)
    End Function

    ''' <summary>
    ''' Matches on the chart's shape Id and returns Nothing when no chart on the sheet has it.
    ''' </summary>
    Private Function GetChart(ByVal pWorksheetId As String, ByVal pChartShapeId As Integer) As Chart
      For Each lChart As Chart In Me.GetWorksheet(pWorksheetId).Charts
        If lChart.ChartObject.Id = pChartShapeId Then Return lChart
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' Optionally writes replacement text, centred both ways, into the cell in the middle of the
    ''' chart's anchor area. It then clears the chart's source data ranges and removes the chart
    ''' shape. The ranges are read from the chart, so they must be cleared before the shape is
    ''' removed.
    ''' </summary>
    Friend Sub DeleteChart(ByVal pReference As WorkbookChartReference, ByVal pHasReplacementText As Boolean, ByVal pReplacementText As String)
      Dim lChart As Chart = Me.GetChart(pReference)
      Dim lCell As Cell = Nothing
      Dim lCellStyle As Aspose.Cells.Style = Nothing

      If pHasReplacementText Then
        ' CInt rounds halves to the even integer: rows 3 to 8 give 5.5 and so row 6, while rows 3
        ' to 6 give 4.5 and so row 4.
        lCell = Me.GetCell(pReference.WorksheetId, CInt((lChart.ChartObject.UpperLeftRow + lChart.ChartObject.LowerRightRow) / 2), CInt((lChart.ChartObject.UpperLeftColumn + lChart.ChartObject.LowerRightColumn) / 2))
        lCellStyle = lCell.GetStyle
        lCellStyle.VerticalAlignment = TextAlignmentType.Center
        lCellStyle.HorizontalAlignment = TextAlignmentType.Center
        lCell.SetStyle(lCellStyle)
        lCell.PutValue(pReplacementText)
      End If
      Me.DeleteChartRanges(lChart)
      Me.GetWorksheet(pReference.WorksheetId).Shapes.Remove(lChart.ChartObject)
    End Sub

    ''' <summary>
    ''' Clears every range the chart reads: both category ranges when they are set, and each series'
    ''' name and values ranges. Cells in these ranges are cleared even if other charts or formulas
    ''' also use them.
    ''' </summary>
    Private Sub DeleteChartRanges(ByVal pChart As Chart)
      If pChart.NSeries.CategoryData = String.Empty = False Then
        Me.DeleteRange(pChart.Worksheet.UniqueId, pChart.NSeries.CategoryData)
      End If
      If pChart.NSeries.SecondCategoryData = String.Empty = False Then
        Me.DeleteRange(pChart.Worksheet.UniqueId, pChart.NSeries.SecondCategoryData)
      End If
      For Each lSeries As Series In pChart.NSeries
        Me.DeleteRange(pChart.Worksheet.UniqueId, lSeries.Name)
        Me.DeleteRange(pChart.Worksheet.UniqueId, lSeries.Values)
      Next
    End Sub

    Friend Sub SetChartTag(ByVal pReference As WorkbookChartReference, ByVal pTag As String)
      Me.GetChart(pReference).ChartObject.AlternativeText = pTag
    End Sub

    ''' <summary>
    ''' Applies the optional title, axis bounds, axis line colours and per-series line and fill
    ''' colours from the settings. A Nothing settings object or a Nothing expression leaves that
    ''' part as it is. Expressions are evaluated here, and a numeric expression that yields Nothing
    ''' also leaves the axis bound automatic.
    ''' </summary>
    Private Sub ApplyChartSettings(ByVal pChart As Chart, ByVal pSettings As MsoChartSettings)
      Dim lValue As Object = Nothing
      Dim lColors As ObjectList = Nothing

      If pSettings Is Nothing = False Then
        If pSettings.Title Is Nothing = False Then
          pChart.Title.Text = pSettings.Title.EvaluateScalar(Of String)()
        End If

        If pChart.ValueAxis Is Nothing = False Then
          With pChart.ValueAxis
            If pSettings.PrimaryAxisMinValue Is Nothing = False Then
              ' Setting a fixed bound clears the automatic flag first, so the library uses the
              ' given value.
              lValue = pSettings.PrimaryAxisMinValue.EvaluateScalar(Of Double)("The primary axis minimum value expression does not produce a numeric value.")
              If lValue Is Nothing = False Then
                pChart.ValueAxis.IsAutomaticMinValue = False
                pChart.ValueAxis.MinValue = CDbl(lValue)
              End If
            End If

            If pSettings.PrimaryAxisMaxValue Is Nothing = False Then
              lValue = pSettings.PrimaryAxisMaxValue.EvaluateScalar(Of Double)("The primary axis maximum value expression does not produce a numeric value.")
              If lValue Is Nothing = False Then
                pChart.ValueAxis.IsAutomaticMaxValue = False
                pChart.ValueAxis.MaxValue = CDbl(lValue)
              End If
            End If

            ' The colour expression is evaluated untyped and converted by ColorSupporter, which
            ' throws with the given message if the value is not a colour. The axis line is
            ' switched to a solid line so that the colour is shown.
            If pSettings.PrimaryAxisLineColor Is Nothing = False Then
              lValue = pSettings.PrimaryAxisLineColor.EvaluateScalar
              If lValue Is Nothing = False Then
                lValue = ColorSupporter.FromValue(lValue, "The primary axis line color expression does not produce a color.")
                pChart.ValueAxis.AxisLine.FormattingType = ChartLineFormattingType.Solid
                pChart.ValueAxis.AxisLine.Color = CType(lValue, System.Drawing.Color)
              End If
            End If
          End With
        End If

        ' The secondary bounds and line colour go to SecondValueAxis, following the same pattern
        ' as the primary axis above.
        If pChart.ValueAxis Is Nothing = False Then
          With pChart.ValueAxis
            If pSettings.SecondaryAxisMinValue Is Nothing = False Then
              lValue = pSettings.SecondaryAxisMinValue.EvaluateScalar(Of Double)("The secondary axis minimum value expression does not produce a numeric value.")
              If lValue Is Nothing = False Then
                pChart.SecondValueAxis.IsAutomaticMinValue = False
                pChart.SecondValueAxis.MinValue = CDbl(lValue)
              End If
            End If

            If pSettings.SecondaryAxisMaxValue Is Nothing = False Then
              lValue = pSettings.SecondaryAxisMaxValue.EvaluateScalar(Of Double)("The secondary axis maximum value expression does not produce a numeric value.")
              If lValue Is Nothing = False Then
                pChart.SecondValueAxis.IsAutomaticMaxValue = False
                pChart.SecondValueAxis.MaxValue = CDbl(lValue)
              End If
            End If

            If pSettings.SecondaryAxisLineColor Is Nothing = False Then
              lValue = pSettings.SecondaryAxisLineColor.EvaluateScalar
              If lValue Is Nothing = False Then
                lValue = ColorSupporter.FromValue(lValue, "The secondary axis line color expression does not produce a color.")
                pChart.SecondValueAxis.AxisLine.FormattingType = ChartLineFormattingType.Solid
                pChart.SecondValueAxis.AxisLine.Color = CType(lValue, System.Drawing.Color)
              End If
            End If
          End With
        End If

        ' Colours are matched to series by position: colour 0 to series 0, and so on. Colours
        ' beyond the series count are ignored and a Nothing entry leaves its series unchanged, so
        ' three colours on a chart with two series use only the first two.
        If pSettings.SeriesLineColors Is Nothing = False Then
          lColors = pSettings.SeriesLineColors.Evaluate.ToObjectList

          If lColors Is Nothing = False Then
            Try
              ' The entries are converted inside lColors itself, since the loop below casts each
              ' entry straight to Color. A failure is rethrown with a message that names the
              ' expression.
              MsoChartSettings.ConvertToColors(lColors)
            Catch ex As Exception
              Throw New Exception("One value of the series line colors expression does not produce a color.", ex)
            End Try
            For lIndex As Integer = 0 To lColors.Count - 1
              lValue = lColors(lIndex)
              If lIndex > pChart.NSeries.Count - 1 Then Exit For
              If lValue Is Nothing = False Then
                pChart.NSeries(lIndex).SeriesLines.FormattingType = ChartLineFormattingType.Solid
                pChart.NSeries(lIndex).SeriesLines.Color = CType(lValue, System.Drawing.Color)
              End If
            Next
          End If
        End If

        ' Same positional matching as for the line colours, applied as a solid area fill.
        If pSettings.SeriesFillColors Is Nothing = False Then
          lColors = pSettings.SeriesFillColors.Evaluate.ToObjectList

          If lColors Is Nothing = False Then
            Try
              MsoChartSettings.ConvertToColors(lColors)
            Catch ex As Exception
              Throw New Exception("One value of the series fill colors expression does not produce a color.", ex)
            End Try
            For lIndex As Integer = 0 To lColors.Count - 1
              lValue = lColors(lIndex)
              If lIndex > pChart.NSeries.Count - 1 Then Exit For
              If lValue Is Nothing = False Then
                pChart.NSeries(lIndex).Area.FillFormat.FillType = FillType.Solid
                pChart.NSeries(lIndex).Area.FillFormat.SolidFill.Color = CType(lValue, System.Drawing.Color)
              End If
            Next
          End If
        End If
      End If
    End Sub

#End Region

#Region "Picture"

    Private Function GetPicture(ByVal pWorksheetId As String, ByVal pId As Integer) As Aspose.Cells.Drawing.Picture
      For Each lPicture As Aspose.Cells.Drawing.Picture In Me.GetWorksheet(pWorksheetId).Pictures
        If lPicture.Id = pId Then Return lPicture
      Next

      Return Nothing
    End Function

    ''' <summary>
    ''' Works like DeleteChart for pictures: optional centred replacement text in the middle cell of
    ''' the anchor area, where CInt rounds halves to even, then removal of the shape itself.
    ''' </summary>
    Private Sub DeletePicture(ByVal pWorksheetId As String, ByVal pId As Integer, ByVal pHasReplacementText As Boolean, ByVal pReplacementText As String)
      Dim lPicture As Aspose.Cells.Drawing.Picture = Me.GetPicture(pWorksheetId, pId)
      Dim lCell As Cell = Nothing
      Dim lCellStyle As Aspose.Cells.Style = Nothing

      If pHasReplacementText Then
        lCell = Me.GetCell(pWorksheetId, CInt((lPicture.UpperLeftRow + lPicture.LowerRightRow) / 2), CInt((lPicture.UpperLeftColumn + lPicture.LowerRightColumn) / 2))
        lCellStyle = lCell.GetStyle
        lCellStyle.VerticalAlignment = TextAlignmentType.Center
        lCellStyle.HorizontalAlignment = TextAlignmentType.Center
        lCell.SetStyle(lCellStyle)
        lCell.PutValue(pReplacementText)
      End If

      ' Matches by reference identity in Shapes and stops right after the removal, so the
      ' collection is not enumerated after it has changed.
      For Each lShape As Aspose.Cells.Drawing.Shape In Me.GetWorksheet(pWorksheetId).Shapes
        If lShape Is lPicture Then
          Me.GetWorksheet(pWorksheetId).Shapes.Remove(lShape)
          Exit For
        End If
      Next
    End Sub

    Private Function GetPictureImage(ByVal pPicture As Aspose.Cells.Drawing.Picture) As System.Drawing.Image
      Return ImageSupporter.ConvertToImage(pPicture.Data)
    End Function

    Friend Sub SetPictureTag(ByVal pReference As WorkbookPictureReference, ByVal pTag As String)
      For Each lPicture As Aspose.Cells.Drawing.Picture In Me.GetWorksheet(pReference.WorksheetId).Pictures
        If lPicture.Id = pReference.PictureId Then
          lPicture.AlternativeText = pTag
          Exit For
        End If
      Next
    End Sub

    ''' <summary>
    ''' For raster pictures (JPEG, PNG, BMP, GIF), decodes the image data and, when the result
    ''' starts and ends with "%%", stores it as alternative text, which FindContent then matches
    ''' like any other picture tag. Other pictures and data that does not fit this test keep their
    ''' existing alternative text.
    ''' </summary>
    Private Sub InitializePictures()
      Dim lImageTag As String = String.Empty

      For Each lSheet As Worksheet In Me.Workbook.Worksheets
        For Each lPicture As Aspose.Cells.Drawing.Picture In lSheet.Pictures
          Select Case lPicture.ImageType
            Case Aspose.Cells.Drawing.ImageType.Jpeg, Aspose.Cells.Drawing.ImageType.Png, Aspose.Cells.Drawing.ImageType.Bmp, Aspose.Cells.Drawing.ImageType.Gif
              Using lPictureImage As System.Drawing.Image = GetPictureImage(lPicture)
                lImageTag = GdiPlusRenderer.DecodeImageData(lPictureImage)
              End Using
              ' lImageTag is reassigned for each raster picture before this test.
              If lImageTag.StartsWith("%%") AndAlso lImageTag.EndsWith("%%") Then
                lPicture.AlternativeText = lImageTag
              End If
          End Select
        Next
      Next
    End Sub

#End Region

#Region "Text boxes"

    ''' <summary>
    ''' Finds a text box by shape Id among all shapes. Other shape kinds with that Id are ignored,
    ''' and Nothing is returned when no text box matches.
    ''' </summary>
    Private Function GetTextBox(ByVal pWorksheetId As String, ByVal pId As Integer) As Aspose.Cells.Drawing.TextBox
      For Each lShape As Aspose.Cells.Drawing.Shape In Me.GetWorksheet(pWorksheetId).Shapes
        If TypeOf lShape Is Aspose.Cells.Drawing.TextBox Then
          If lShape.Id = pId Then Return lShape
        End If
      Next

      Return Nothing
    End Function

#End Region

#Region "Find content"

    ''' <summary>
    ''' True when the cell lies inside any hyperlink area on its sheet. FindContent uses this so
    ''' that such cells are reported only through their hyperlink.
    ''' </summary>
    Private Function IsPartOfHyperlink(ByVal pCell As Cell) As Boolean
      For Each lHyperlink As Aspose.Cells.Hyperlink In pCell.Worksheet.Hyperlinks
        With lHyperlink.Area
          If pCell.Row >= .StartRow AndAlso pCell.Row <= .EndRow Then
            If pCell.Column >= .StartColumn AndAlso pCell.Column <= .EndColumn Then
              Return True
            End If
          End If
        End With
      Next

      Return False
    End Function

    ''' <summary>
    ''' Rewrites one header or footer section by replacing every occurrence of the stored portion
    ''' with pText. The two nested selects pick the matching getter and setter for normal,
    ''' first-page or even-page text.
    ''' </summary>
    Private Sub ReplaceHeaderOrFooter(ByVal pReference As WorkbookWorksheetPageSetupAreaSectionPortionReference, ByVal pText As String)
      Dim lSection As Integer = ConvertToPageSetupSection(pReference.Section)
      Dim lPageSetup As PageSetup = Me.GetWorksheet(pReference.WorksheetId).PageSetup

      Select Case pReference.Area
        Case MicrosoftExcelWorkbookPageSetupArea.Header
          Select Case pReference.AreaType
            Case MicrosoftExcelWorkbookPageSetupAreaType.Normal
              lPageSetup.SetHeader(lSection, lPageSetup.GetHeader(lSection).Replace(pReference.Portion, pText))
            Case MicrosoftExcelWorkbookPageSetupAreaType.FirstPage
              lPageSetup.SetFirstPageHeader(lSection, lPageSetup.GetFirstPageHeader(lSection).Replace(pReference.Portion, pText))
            Case MicrosoftExcelWorkbookPageSetupAreaType.EvenPage
              lPageSetup.SetEvenHeader(lSection, lPageSetup.GetEvenHeader(lSection).Replace(pReference.Portion, pText))
          End Select
        Case MicrosoftExcelWorkbookPageSetupArea.Footer
          Select Case pReference.AreaType
            Case MicrosoftExcelWorkbookPageSetupAreaType.Normal
              lPageSetup.SetFooter(lSection, lPageSetup.GetFooter(lSection).Replace(pReference.Portion, pText))
            Case MicrosoftExcelWorkbookPageSetupAreaType.FirstPage
              lPageSetup.SetFirstPageFooter(lSection, lPageSetup.GetFirstPageFooter(lSection).Replace(pReference.Portion, pText))
            Case MicrosoftExcelWorkbookPageSetupAreaType.EvenPage
              lPageSetup.SetEvenFooter(lSection, lPageSetup.GetEvenFooter(lSection).Replace(pReference.Portion, pText))
          End Select
      End Select
    End Sub

    ''' <summary>
    ''' Reads the current value at a location. The Select Case compares exact runtime types, so
    ''' hyperlink, text box and header or footer references fall to Case Else and yield Nothing.
    ''' Cells return a typed WorkbookCellContent.
    ''' </summary>
    Friend Function GetContainerContent(ByVal pReference As WorkbookContentContainerReference) As Object
      Dim lCell As Cell = Nothing
      Dim lPicture As Aspose.Cells.Drawing.Picture = Nothing

      Select Case pReference.GetType
        Case GetType(WorkbookCellReference)
          lCell = Me.GetCell(CType(pReference, WorkbookCellReference))
          Select Case lCell.Type
            Case CellValueType.IsBool
              Return New WorkbookCellContent(pReference, lCell.BoolValue)
            Case CellValueType.IsDateTime
              Return New WorkbookCellContent(pReference, lCell.DateTimeValue)
            ' Error cells are reported with a Nothing value, the same as empty cells.
            Case CellValueType.IsNull, CellValueType.IsError
              Return New WorkbookCellContent(pReference, Nothing)
            Case CellValueType.IsNumeric
              Return New WorkbookCellContent(pReference, lCell.DoubleValue)
            Case CellValueType.IsString
              Return New WorkbookCellContent(pReference, lCell.StringValue)
            Case CellValueType.IsUnknown
              Return New WorkbookCellContent(pReference, lCell.Value)
            Case Else
              Throw New Exception("The excel cell type '" & lCell.Type.ToString & "' cannot be processed.")
          End Select
        Case GetType(WorkbookWorksheetNamePortionReference)
          With CType(pReference, WorkbookWorksheetNamePortionReference)
            ' EndIndex is inclusive, so the length is EndIndex - StartIndex + 1: indices 6 to 10
            ' read five characters.
            Return New WorkbookWorksheetNamePortion(pReference, Me.GetWorksheet(.WorksheetId).Name.Substring(.StartIndex, .EndIndex - .StartIndex + 1))
          End With
        Case GetType(WorkbookPictureReference)
          With CType(pReference, WorkbookPictureReference)
            lPicture = Me.GetPicture(.WorksheetId, .PictureId)
            Return New WorkbookPicture(CType(pReference, WorkbookPictureReference), GetPictureImage(lPicture), lPicture.AlternativeText)
          End With
        Case GetType(WorkbookChartReference)
          Return New WorkbookChart(CType(pReference, WorkbookChartReference), Me.GetChart(CType(pReference, WorkbookChartReference)).ChartObject.AlternativeText)
        Case Else
          Return Nothing
      End Select
    End Function

    ''' <summary>
    ''' Writes a value to a location and reports any row changes this caused. Only a data table
    ''' written into a cell can return non-empty changes; every other branch returns a fresh empty
    ''' MicrosoftExcelWorkbookChanges. The expected value depends on the reference: a Hyperlink for
    ''' hyperlink references, a Graphic for pictures, a DataTable for charts, and any value for
    ''' cells, header or footer portions, sheet names and text boxes.
    ''' </summary>
    Friend Function SetContainerContent(ByVal pReference As WorkbookContentContainerReference, ByVal pValue As Object) As MicrosoftExcelWorkbookChanges
      Dim lWorksheetName As String = String.Empty
      Dim lNewWorksheetName As String = String.Empty
      Dim lGraphic As Graphic = Nothing
      Dim lPictureTag As String = String.Empty
      Dim lWorksheet As Worksheet = Nothing

      Select Case pReference.GetType
        Case GetType(WorkbookCellReference)
          ' A Hyperlink value written to a plain cell puts its effective text into the cell and
          ' adds a one-cell hyperlink there.
          If pValue Is Nothing = False AndAlso TypeOf pValue Is QuabeTor.Server.Data.Hyperlink Then
            With pReference.CastAs(Of WorkbookCellReference)()
              Me.SetCellContent(New WorkbookCellReference(.WorksheetId, .RowIndex, .ColumnIndex), CType(pValue, QuabeTor.Server.Data.Hyperlink).EffectiveText)
              Me.GetWorksheet(pReference.WorksheetId).Hyperlinks.Add(.RowIndex, .ColumnIndex, 1, 1, CType(pValue, QuabeTor.Server.Data.Hyperlink).Url)
            End With
            Return New MicrosoftExcelWorkbookChanges
          Else
            Return Me.SetCellContent(pReference.CastAs(Of WorkbookCellReference)(), pValue)
          End If
        Case GetType(WorkbookHyperlinkReference)
          ' The hyperlink object is updated in place; pValue must be a Hyperlink, or the cast
          ' throws.
          With pReference.CastAs(Of WorkbookHyperlinkReference)().Hyperlink
            .Address = CType(pValue, QuabeTor.Server.Data.Hyperlink).Url
            .TextToDisplay = CType(pValue, QuabeTor.Server.Data.Hyperlink).EffectiveText
          End With
          Return New MicrosoftExcelWorkbookChanges
        Case GetType(WorkbookWorksheetPageSetupAreaSectionPortionReference)
          With pReference.CastAs(Of WorkbookWorksheetPageSetupAreaSectionPortionReference)()
            lWorksheet = Me.GetWorksheet(.WorksheetId)
            If TypeOf pValue Is QuabeTor.Server.Data.Graphic Then
              lGraphic = pValue
              ' The two Boolean flags select the first-page or even-page variant and the third
              ' chooses header over footer. The picture gets PNG bytes and the graphic's intended
              ' size with its aspect ratio unlocked, and its alternative text is cleared. The tag
              ' text in the section is then replaced with &G, the header and footer code that
              ' shows the section picture.
              With lWorksheet.PageSetup.SetPicture(.AreaType = MicrosoftExcelWorkbookPageSetupAreaType.FirstPage, .AreaType = MicrosoftExcelWorkbookPageSetupAreaType.EvenPage, .Area = MicrosoftExcelWorkbookPageSetupArea.Header, ConvertToPageSetupSection(.Section), ImageSupporter.ConvertToBytes(lGraphic.Image, System.Drawing.Imaging.ImageFormat.Png))
                .IsAspectRatioLocked = False
                .SourceFullName = Nothing
                .Data = lGraphic.GetArray(System.Drawing.Imaging.ImageFormat.Png)
                .AlternativeText = String.Empty
                .Width = lGraphic.IntendedWidth
                .Height = lGraphic.IntendedHeight
              End With
              Me.ReplaceHeaderOrFooter(CType(pReference, WorkbookWorksheetPageSetupAreaSectionPortionReference), "&G")
            Else
              Me.ReplaceHeaderOrFooter(CType(pReference, WorkbookWorksheetPageSetupAreaSectionPortionReference), pValue.ToString)
            End If
          End With
          Return New MicrosoftExcelWorkbookChanges
        Case GetType(WorkbookWorksheetNamePortionReference)
          With pReference.CastAs(Of WorkbookWorksheetNamePortionReference)()
            lWorksheetName = Me.GetWorksheetName(.WorksheetId)
            ' Keeps the text before StartIndex and after the inclusive EndIndex. Example: the name
            ' "Sales {{Y}}" with indices 6 to 10 and the value "North" gives "Sales " plus "North"
            ' plus the empty remainder from index 11, so "Sales North".
            lNewWorksheetName = lWorksheetName.Substring(0, .StartIndex) & pValue.ToString & If(lWorksheetName.Length = .EndIndex, String.Empty, lWorksheetName.Substring(.EndIndex + 1))
            Me.SetWorksheetName(.WorksheetId, lNewWorksheetName)
          End With
          Return New MicrosoftExcelWorkbookChanges
        Case GetType(WorkbookPictureReference)
          With pReference.CastAs(Of WorkbookPictureReference)()
            ' Replaces the picture data in place and keeps its anchor. Clearing the alternative
            ' text means a later FindContent no longer matches this picture.
            With Me.GetPicture(.WorksheetId, .PictureId)
              lGraphic = pValue
              .IsAspectRatioLocked = False
              .SourceFullName = Nothing
              .Data = lGraphic.GetArray(System.Drawing.Imaging.ImageFormat.Png)
              .AlternativeText = String.Empty
              .Width = lGraphic.IntendedWidth
              .Height = lGraphic.IntendedHeight
            End With
          End With
          Return New MicrosoftExcelWorkbookChanges
        Case GetType(WorkbookChartReference)
          ' Charts accept only a data table, which SetChartContentToTable writes to a hidden
          ' helper sheet and binds to the chart.
          Me.SetChartContentToTable(pReference.CastAs(Of WorkbookChartReference)(), CType(pValue, QuabeTor.Server.Data.DataTable))
          Return New MicrosoftExcelWorkbookChanges
        Case GetType(WorkbookTextBoxReference)
          With Me.GetTextBox(pReference.CastAs(Of WorkbookTextBoxReference)().WorksheetId, pReference.CastAs(Of WorkbookTextBoxReference)().TextBoxShapeId)
            ' Splices the value into the HTML at the stored offsets, and a Nothing value removes
            ' the matched span. Offsets found earlier for the same text box no longer line up once
            ' this changes the length of its HTML.
            .HtmlText = .HtmlText.Substring(0, pReference.CastAs(Of WorkbookTextBoxReference)().StartIndex) & If(pValue Is Nothing, String.Empty, pValue.ToString) & .HtmlText.Substring(pReference.CastAs(Of WorkbookTextBoxReference)().StartIndex + pReference.CastAs(Of WorkbookTextBoxReference)().Length)
          End With
          Return New MicrosoftExcelWorkbookChanges
        Case Else
          Throw New Exception("A workbook content container reference of type '" & pReference.GetType.Name & "' is not supported.")
      End Select
    End Function

    ''' <summary>
    ''' Removes the content at a location, optionally leaving replacement text in its place.
    ''' Reference types without a case here are ignored without any error.
    ''' </summary>
    Friend Sub DeleteContainer(ByVal pReference As WorkbookContentContainerReference, ByVal pHasReplacementText As Boolean, ByVal pReplacementText As String)
      Dim lName As String = String.Empty
      Dim lNamePortion As String = String.Empty

      Select Case pReference.GetType
        Case GetType(WorkbookCellReference)
          ' A cell is cleared with Nothing, or receives the replacement text through the normal
          ' cell path, including GetSafeText.
          Me.SetCellContent(pReference.CastAs(Of WorkbookCellReference)(), If(pHasReplacementText, pReplacementText, Nothing))

        Case GetType(WorkbookHyperlinkReference)
          With pReference.CastAs(Of WorkbookHyperlinkReference)()
            .Hyperlink.Delete()
            If pHasReplacementText Then
              Me.SetCellContent(New WorkbookCellReference(.WorksheetId, .RowIndex, .ColumnIndex), pReplacementText)
            End If
          End With

        Case GetType(WorkbookWorksheetNamePortionReference)
          With pReference.CastAs(Of WorkbookWorksheetNamePortionReference)()
            ' The prefix and suffix are read only when they exist, so a match covering the whole
            ' name leaves both empty; the name then becomes just the replacement text, or an empty
            ' string without one.
            If .StartIndex > 0 Then lName = Me.GetWorksheet(.WorksheetId).Name.Substring(0, .StartIndex)
            If .EndIndex < Me.GetWorksheet(.WorksheetId).Name.Length - 1 Then lNamePortion = Me.GetWorksheet(.WorksheetId).Name.Substring(.EndIndex + 1)
            Me.SetWorksheetName(.WorksheetId, lName & If(pHasReplacementText, pReplacementText, String.Empty) & lNamePortion)
          End With

        Case GetType(WorkbookPictureReference)
          With pReference.CastAs(Of WorkbookPictureReference)()
            Me.DeletePicture(.WorksheetId, .PictureId, pHasReplacementText, pReplacementText)
          End With

        Case GetType(WorkbookChartReference)
          Me.DeleteChart(pReference.CastAs(Of WorkbookChartReference)(), pHasReplacementText, pReplacementText)

        Case GetType(WorkbookWorksheetPageSetupAreaSectionPortionReference)
          Me.ReplaceHeaderOrFooter(CType(pReference, WorkbookWorksheetPageSetupAreaSectionPortionReference), If(pHasReplacementText, pReplacementText, String.Empty))

        ' Writing Nothing through SetContainerContent deletes the matched span;
        ' pHasReplacementText and pReplacementText are not used for text boxes.
        Case GetType(WorkbookTextBoxReference)
          Me.SetContainerContent(pReference, Nothing)

      End Select
    End Sub

    ''' <summary>
    ''' Collects the matches of every worksheet in collection order.
    ''' </summary>
    Friend Function FindContent(ByVal pPattern As String) As IEnumerable(Of WorkbookContent)
      Dim lContent As New List(Of WorkbookContent)

      For Each lSheetId As String In Me.GetWorksheetIds
        lContent.AddRange(Me.FindContent(lSheetId, pPattern))
      Next

      Return lContent
    End Function

    ''' <summary>
    ''' Searches one sheet in a fixed order: header and footer sections, charts, pictures, text
    ''' boxes, cells, hyperlinks, and finally the sheet name. Charts, pictures, cells and hyperlinks
    ''' must match their whole text, since the pattern is wrapped in ^ and $. Text boxes, header and
    ''' footer sections and the sheet name yield every match inside their text.
    ''' </summary>
    Friend Function FindContent(ByVal pWorksheetId As String, ByVal pPattern As String) As IEnumerable(Of WorkbookContent)
      Dim lContent As New List(Of WorkbookContent)
      Dim lWorksheet As Worksheet = Nothing
      Dim lTempWorksheets As New List(Of Worksheet)

      lWorksheet = Me.GetWorksheet(pWorksheetId)
      ' Header and footer portions come first in the result list.
      lContent.AddRange(Me.FindContentInPageSetupAreaSections(lWorksheet, pPattern))

      For Each lChart As Chart In lWorksheet.Charts
        If RegularExpressionSupporter.Matches("^" & pPattern & "$", lChart.ChartObject.AlternativeText) Then
          ' The chart's RowSpan is the lower-right row minus the upper-left row plus one; a chart
          ' from row 4 to row 9 spans 6 rows.
          lContent.Add(New WorkbookChart(New WorkbookChartReference(lWorksheet.UniqueId, lChart.ChartObject.Id, lChart.ChartObject.UpperLeftRow, lChart.ChartObject.UpperLeftColumn, lChart.ChartObject.LowerRightRow - lChart.ChartObject.UpperLeftRow + 1), lChart.ChartObject.AlternativeText))
        End If
      Next

      For Each lPicture As Aspose.Cells.Drawing.Picture In lWorksheet.Pictures
        If RegularExpressionSupporter.Matches("^" & pPattern & "$", lPicture.AlternativeText) Then
          lContent.Add(New WorkbookPicture(New WorkbookPictureReference(lWorksheet.UniqueId, lPicture.Id, lPicture.UpperLeftRow, lPicture.UpperLeftColumn, lPicture.Width, lPicture.Height, lPicture.LowerRightRow - lPicture.UpperLeftRow + 1), Me.GetPictureImage(lPicture), lPicture.AlternativeText))
        End If
      Next

      Dim lText As String = String.Empty
      ' Text boxes are searched in HtmlText, so the match indices refer to the markup and line up
      ' with the splice in SetContainerContent.
      For Each lShape As Aspose.Cells.Drawing.Shape In lWorksheet.Shapes
        If TypeOf lShape Is Aspose.Cells.Drawing.TextBox Then
          For Each lMatch As Match In RegularExpressionSupporter.GetAllMatches(pPattern, lShape.HtmlText)
            lContent.Add(New WorkbookTextBoxPortion(New WorkbookTextBoxReference(pWorksheetId, lShape.Id, lMatch.Index, lMatch.Length, lShape.UpperLeftRow, lShape.UpperLeftColumn, lShape.LowerRightRow - lShape.UpperLeftRow + 1), lMatch.Value))
          Next
        End If
      Next

      For Each lCell As Cell In lWorksheet.Cells
        ' Only plain string constants are candidates. Formula and array-formula cells, cells
        ' inside pivot tables and cells covered by a hyperlink are skipped; the hyperlinks
        ' themselves are reported by the next loop.
        If lCell.IsFormula = False AndAlso lCell.IsArrayFormula = False AndAlso lCell.Value Is Nothing = False Then
          If TypeOf lCell.Value Is String Then
            If Me.IsPartOfPivotTable(lCell, lWorksheet.PivotTables.ToList) = False Then
              If RegularExpressionSupporter.Matches("^" & pPattern & "$", lCell.Value.ToString) Then
                If Me.IsPartOfHyperlink(lCell) = False Then
                  lContent.Add(New WorkbookCellContent(New WorkbookCellReference(lWorksheet.UniqueId, lCell.Row, lCell.Column), lCell.Value))
                End If
              End If
            End If
          End If
        End If
      Next

      For Each lHyperlink As Aspose.Cells.Hyperlink In lWorksheet.Hyperlinks
        ' The hyperlink is considered unless its first cell holds an array formula; an empty first
        ' cell still qualifies.
        If lWorksheet.Cells.CheckCell(lHyperlink.Area.StartRow, lHyperlink.Area.StartColumn) Is Nothing OrElse lWorksheet.Cells.CheckCell(lHyperlink.Area.StartRow, lHyperlink.Area.StartColumn).IsArrayFormula = False Then
          If RegularExpressionSupporter.Matches("^" & pPattern & "$", lHyperlink.TextToDisplay) Then
            lContent.Add(New WorkbookCellContent(New WorkbookHyperlinkReference(lWorksheet.UniqueId, lHyperlink.Area.StartRow, lHyperlink.Area.StartColumn, lHyperlink), lHyperlink.TextToDisplay))
          End If
        End If
      Next

      ' Each match in the name becomes a portion with an inclusive end index: a match of length 3
      ' at index 0 gives 0 to 2.
      For Each lMatch As Match In RegularExpressionSupporter.GetAllMatches(pPattern, lWorksheet.Name)
        lContent.Add(New WorkbookWorksheetNamePortion(New WorkbookWorksheetNamePortionReference(lWorksheet.UniqueId, lMatch.Index, lMatch.Index + lMatch.Length - 1), lMatch.Value))
      Next

      Return lContent
    End Function

    ''' <summary>
    ''' Checks all eighteen sections: left, centre and right (0, 1, 2) of the header and the footer,
    ''' for normal, first-page and even-page pages.
    ''' </summary>
    Private Function FindContentInPageSetupAreaSections(ByVal pWorksheet As Worksheet, ByVal pPattern As String) As IEnumerable(Of WorkbookContent)
      Dim lContent As New List(Of WorkbookContent)

      With pWorksheet.PageSetup
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetHeader(0), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Header, MicrosoftExcelWorkbookPageSetupAreaType.Normal, MicrosoftExcelWorkbookPageSetupAreaSection.Left))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetHeader(1), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Header, MicrosoftExcelWorkbookPageSetupAreaType.Normal, MicrosoftExcelWorkbookPageSetupAreaSection.Center))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetHeader(2), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Header, MicrosoftExcelWorkbookPageSetupAreaType.Normal, MicrosoftExcelWorkbookPageSetupAreaSection.Right))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetFooter(0), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Footer, MicrosoftExcelWorkbookPageSetupAreaType.Normal, MicrosoftExcelWorkbookPageSetupAreaSection.Left))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetFooter(1), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Footer, MicrosoftExcelWorkbookPageSetupAreaType.Normal, MicrosoftExcelWorkbookPageSetupAreaSection.Center))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetFooter(2), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Footer, MicrosoftExcelWorkbookPageSetupAreaType.Normal, MicrosoftExcelWorkbookPageSetupAreaSection.Right))

        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetFirstPageHeader(0), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Header, MicrosoftExcelWorkbookPageSetupAreaType.FirstPage, MicrosoftExcelWorkbookPageSetupAreaSection.Left))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetFirstPageHeader(1), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Header, MicrosoftExcelWorkbookPageSetupAreaType.FirstPage, MicrosoftExcelWorkbookPageSetupAreaSection.Center))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetFirstPageHeader(2), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Header, MicrosoftExcelWorkbookPageSetupAreaType.FirstPage, MicrosoftExcelWorkbookPageSetupAreaSection.Right))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetFirstPageFooter(0), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Footer, MicrosoftExcelWorkbookPageSetupAreaType.FirstPage, MicrosoftExcelWorkbookPageSetupAreaSection.Left))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetFirstPageFooter(1), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Footer, MicrosoftExcelWorkbookPageSetupAreaType.FirstPage, MicrosoftExcelWorkbookPageSetupAreaSection.Center))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetFirstPageFooter(2), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Footer, MicrosoftExcelWorkbookPageSetupAreaType.FirstPage, MicrosoftExcelWorkbookPageSetupAreaSection.Right))

        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetEvenHeader(0), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Header, MicrosoftExcelWorkbookPageSetupAreaType.EvenPage, MicrosoftExcelWorkbookPageSetupAreaSection.Left))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetEvenHeader(1), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Header, MicrosoftExcelWorkbookPageSetupAreaType.EvenPage, MicrosoftExcelWorkbookPageSetupAreaSection.Center))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetEvenHeader(2), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Header, MicrosoftExcelWorkbookPageSetupAreaType.EvenPage, MicrosoftExcelWorkbookPageSetupAreaSection.Right))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetEvenFooter(0), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Footer, MicrosoftExcelWorkbookPageSetupAreaType.EvenPage, MicrosoftExcelWorkbookPageSetupAreaSection.Left))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetEvenFooter(1), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Footer, MicrosoftExcelWorkbookPageSetupAreaType.EvenPage, MicrosoftExcelWorkbookPageSetupAreaSection.Center))
        lContent.AddRange(Me.FindContentInPageSetupAreaSection(.GetEvenFooter(2), pPattern, pWorksheet.UniqueId, MicrosoftExcelWorkbookPageSetupArea.Footer, MicrosoftExcelWorkbookPageSetupAreaType.EvenPage, MicrosoftExcelWorkbookPageSetupAreaSection.Right))
      End With

      Return lContent
    End Function

    Private Function FindContentInPageSetupAreaSection(ByVal pText As String, ByVal pPattern As String, ByVal pWorksheetId As String, ByVal pArea As MicrosoftExcelWorkbookPageSetupArea, ByVal pAreaType As MicrosoftExcelWorkbookPageSetupAreaType, ByVal pSection As MicrosoftExcelWorkbookPageSetupAreaSection) As IEnumerable(Of WorkbookContent)
      Dim lContent As New List(Of WorkbookContent)

      For Each lMatch As Match In RegularExpressionSupporter.GetAllMatches(pPattern, pText)
        ' Every match becomes its own result. Because the reference stores only the matched text,
        ' two equal matches in one section lead to two references, and each of them replaces every
        ' occurrence.
        lContent.Add(New WorkbookWorksheetPageSetupAreaSectionPortion(New WorkbookWorksheetPageSetupAreaSectionPortionReference(pWorksheetId, pArea, pAreaType, pSection, lMatch.Value), lMatch.Value))
      Next

      Return lContent
    End Function

#End Region

#Region "Cell content"

    Private Function SetCellContent(ByVal pReference As WorkbookCellReference, ByVal pValue As Object) As MicrosoftExcelWorkbookChanges
      Return Me.SetCellContent(Me.GetCell(pReference), pValue)
    End Function

    ''' <summary>
    ''' Dispatches on the value's runtime type. Nothing clears the cell, and a DataTable is expanded
    ''' into a table anchored at this cell; that is the only case that can return row changes. Dates
    ''' and strings get special handling, and anything else goes to PutValue as it is.
    ''' </summary>
    Private Function SetCellContent(ByVal pCell As Cell, ByVal pValue As Object) As MicrosoftExcelWorkbookChanges
      If pValue Is Nothing Then
        pCell.Value = Nothing
        Return New MicrosoftExcelWorkbookChanges
      Else
        If TypeOf pValue Is QuabeTor.Server.Data.DataTable Then
          Return Me.SetCellContentToTable(New WorkbookCellReference(pCell.Worksheet.UniqueId, pCell.Row, pCell.Column), CType(pValue, QuabeTor.Server.Data.DataTable))
        ElseIf TypeOf pValue Is Date Then
          ' A cell without a date number format receives the date as text and lets the library
          ' convert it and set a style. A cell that already has a date format receives the Date
          ' itself, so its format is kept.
          If pCell.GetStyle.IsDateTime = False Then
            pCell.PutValue(CDate(pValue).ToString, True, True)
          Else
            pCell.PutValue(CDate(pValue))
          End If
          Return New MicrosoftExcelWorkbookChanges
        ElseIf TypeOf pValue Is String Then
          ' Strings are escaped by GetSafeText, so doubled brackets and braces do not appear
          ' literally in the sheet until GetContent restores them.
          pCell.PutValue(MicrosoftExcelWorkbook.GetSafeText(pValue.ToString))
          Return New MicrosoftExcelWorkbookChanges
        Else
          pCell.PutValue(pValue)
          Return New MicrosoftExcelWorkbookChanges
        End If
      End If
    End Function

#Region "Content to table"

    ''' <summary>
    ''' Writes a data table whose top-left cell is the reference. The steps run in this order: make
    ''' room for the rows, capture the merge map, apply styles, indents, values, merges, row heights
    ''' and column widths, then optionally delete the row below, add an auto filter and delete the
    ''' row above. Each inserted or deleted block is registered in the returned changes. The merge
    ''' map is captured after the rows are inserted, and the row above is deleted last, so every row
    ''' index computed from pReference.RowIndex is still valid when it is used.
    ''' </summary>
    Private Function SetCellContentToTable(ByVal pReference As WorkbookCellReference, ByVal pTable As QuabeTor.Server.Data.DataTable) As MicrosoftExcelWorkbookChanges
      Dim lStyle As Aspose.Cells.Style = Nothing
      Dim lGraphic As Graphic = Nothing
      Dim lCell As Cell = Nothing
      Dim lSheet As Worksheet = Nothing
      Dim lTableRow As DataTableRow = Nothing
      Dim lInsertedCell As DataTableCell = Nothing
      Dim lChanges As New MicrosoftExcelWorkbookChanges
      Dim lImage As Image = Nothing
      Dim lTargetRange As TableTargetRange = Nothing
      Dim lRangeFirstColumnIndex As Integer = Integer.MinValue
      Dim lRangeFirstRowIndex As Integer = Integer.MinValue
      Dim lRangeLastColumnIndex As Integer = Integer.MinValue
      Dim lMaxColumnWidth As Integer = Integer.MinValue
      Dim lMaxAllowedColumnWidth As Integer = Integer.MinValue
      Dim lHeaderRanges As New List(Of Tuple(Of Integer, Integer))

      lSheet = Me.GetWorksheet(pReference.WorksheetId)

      ' lRangeFirstRowIndex is the 0-based offset of the last header row. lRangeLastColumnIndex is
      ' set to the first column of that row whose type is data, subtotal top header or total top
      ' header. It stays Integer.MinValue when there is no such column, which later disables the
      ' filter.
      If pTable.HasHeaderRows Then
        lRangeFirstRowIndex = pTable.GetHeaderRowCount - 1
        lRangeLastColumnIndex = Integer.MinValue

        With pTable.GetHeaderRows.Last
          For lColumnIndex As Integer = 0 To .Cells.Count - 1
            If .Cells(lColumnIndex).Type = DataTableCellType.Data OrElse .Cells(lColumnIndex).Type = DataTableCellType.SubTotalsTopHeader OrElse .Cells(lColumnIndex).Type = DataTableCellType.TotalsTopHeader Then
              lRangeLastColumnIndex = lColumnIndex
              Exit For
            End If
          Next

        End With
      End If

      ' With InterpretTextAsHtml, every raw string value is switched to HTML on the passed table
      ' itself, so the caller's table stays changed after the call.
      If pTable.ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).InterpretTextAsHtml Then
        For Each lRow As DataTableRow In pTable.Rows
          For Each lCurrentCell As DataTableCell In lRow.Cells
            If lCurrentCell.Value Is Nothing = False AndAlso lCurrentCell.ValueType = DataTableCellValueType.Raw AndAlso TypeOf lCurrentCell.Value Is String Then
              lCurrentCell.ValueType = DataTableCellValueType.Html
            End If
          Next
        Next
      End If

      ' Overwrite has no case here and inserts nothing.
      Select Case pTable.ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).RowInsertionMode
        Case MicrosoftExcelWorkbookDataTableRowInsertionMode.InsertRows
          ' InsertRows: one full row is inserted below the anchor row for every extra table row.
          ' The anchor row's merges are replicated into it, and each column's style is copied from
          ' the row just above. Example: 4 rows at row 10 insert rows 11, 12 and 13 and register
          ' 11 to 13 across all columns.
          For lRowIndex As Integer = 1 To pTable.Rows.Count - 1
            lSheet.Cells.InsertRows(pReference.RowIndex + lRowIndex, 1, True)
            Me.ReplicateHorizontalMerges(pReference.WorksheetId, pReference.RowIndex, pReference.RowIndex + lRowIndex, 0, lSheet.Cells.Rows(pReference.RowIndex).LastCell.Column)
            For lColumnIndex As Integer = 0 To lSheet.Cells.Rows(pReference.RowIndex + lRowIndex - 1).LastCell.Column
              If lSheet.Cells.Rows(pReference.RowIndex + lRowIndex - 1).GetCellOrNull(lColumnIndex) Is Nothing = False Then
                lSheet.Cells(pReference.RowIndex + lRowIndex, lColumnIndex).SetStyle(lSheet.Cells(pReference.RowIndex + lRowIndex - 1, lColumnIndex).GetStyle)
              End If
            Next
          Next
          ' The change is registered only when rows were actually inserted.
          If pTable.Rows.Count > 1 Then
            lChanges.RegisterRowChange(False, pReference.RowIndex + 1, pReference.RowIndex + pTable.Rows.Count - 1, 0, Integer.MaxValue)
          End If
        Case MicrosoftExcelWorkbookDataTableRowInsertionMode.InsertCells
          If pTable.Rows.Count > 1 Then
            Me.InsertTableRangeCells(lSheet.UniqueId, pReference.RowIndex, pReference.ColumnIndex, pTable.Columns.Count, pTable.Rows.Count)
            ' Only the table's column band is registered here, from the anchor column to the
            ' effective column of the first row's last cell, so references beside the table are
            ' not shifted.
            lChanges.RegisterRowChange(False, pReference.RowIndex + 1, pReference.RowIndex + pTable.Rows.Count - 1, pReference.ColumnIndex, GetEffectiveColumnIndex(lSheet, pReference.RowIndex, pReference.ColumnIndex, pTable.Rows.First.Cells.Count - 1))
          End If
        ' CopyRows: each extra row is a full copy of the anchor row, values included. For a
        ' single-row table the change is still registered, with its last row before its first
        ' (anchor 10 gives rows 11 to 10). GetEffectivelyAddedOrRemovedRows counts nothing for it,
        ' but HasNonDeletionChange still sees it.
        Case MicrosoftExcelWorkbookDataTableRowInsertionMode.CopyRows
          For lRowIndex As Integer = 1 To pTable.Rows.Count - 1
            lSheet.Cells.InsertRows(pReference.RowIndex + lRowIndex, 1, True)
            lSheet.Cells.CopyRow(lSheet.Cells, pReference.RowIndex, pReference.RowIndex + lRowIndex)
          Next
          lChanges.RegisterRowChange(False, pReference.RowIndex + 1, pReference.RowIndex + pTable.Rows.Count - 1, 0, Integer.MaxValue)
        Case MicrosoftExcelWorkbookDataTableRowInsertionMode.CopyBodyRows
          ' CopyBodyRows: the template must already hold the header rows and the first body row,
          ' and the later rows are inserted as copies of that first body row. Example: 2 header
          ' rows and 6 table rows at row 10 give a template index of 3; rows 13, 14 and 15 are
          ' inserted as copies of row 12, and 13 to 15 are registered.
          Dim lTemplateIndex As Integer = pTable.GetHeaderRowCount + 1
          For lRowIndex As Integer = lTemplateIndex To pTable.Rows.Count - 1
            lSheet.Cells.InsertRows(pReference.RowIndex + lRowIndex, 1, True)
            lSheet.Cells.CopyRow(lSheet.Cells, pReference.RowIndex + pTable.GetHeaderRowCount, pReference.RowIndex + lRowIndex)
          Next
          lChanges.RegisterRowChange(False, pReference.RowIndex + lTemplateIndex, pReference.RowIndex + pTable.Rows.Count - 1, 0, Integer.MaxValue)
      End Select

      ' Built now, after the insertion, so the map covers the final rows and still sees the
      ' template's own merged areas before the table's merges are added.
      lTargetRange = TableTargetRange.FromRange(lSheet, pReference.RowIndex, pTable.Rows.Count, pReference.ColumnIndex, pTable.Columns.Count)

      For lRowIndex As Integer = 0 To pTable.Rows.Count - 1
        With pTable.Rows(lRowIndex)
          For lColumnIndex As Integer = 0 To .Cells.Count - 1
            With .Cells(lColumnIndex)
              ' The style goes to every cell across a merged area in the row, so borders and fills
              ' cover its full width.
              For Each lEffectiveCell As Cell In lTargetRange.GetEffectiveCells(lRowIndex, lColumnIndex)
                Me.SetStyle(lEffectiveCell, .Style)
              Next
            End With
          Next
        End With
      Next

      For lRowIndex As Integer = 0 To pTable.Rows.Count - 1
        With pTable.Rows(lRowIndex)
          For lColumnIndex As Integer = 0 To .Cells.Count - 1
            With .Cells(lColumnIndex)
              If .IndentLevel <> 0 Then
                lCell = lTargetRange.GetEffectiveCell(lRowIndex, lColumnIndex)
                lStyle = lCell.GetStyle
                ' The table's indent level is doubled for the sheet, so level 1 becomes 2.
                lStyle.IndentLevel = .IndentLevel * 2
                lCell.SetStyle(lStyle)
              End If
            End With
          Next
        End With
      Next

      For lRowIndex As Integer = 0 To pTable.Rows.Count - 1
        With pTable.Rows(lRowIndex)
          For lColumnIndex As Integer = 0 To .Cells.Count - 1
            With .Cells(lColumnIndex)
              Select Case .ValueType
                Case DataTableCellValueType.Raw
                  ' Raw values go through SetCellContent, so strings are escaped and dates follow
                  ' the cell's format. A nested DataTable would be written as a table of its own,
                  ' and its row changes are not added to lChanges.
                  Me.SetCellContent(lTargetRange.GetEffectiveCell(lRowIndex, lColumnIndex), .Value)
                Case DataTableCellValueType.Html
                  ' An empty or missing HTML value writes a one-point non-breaking-space span, so
                  ' the cell still receives HTML content.
                  lTargetRange.GetEffectiveCell(lRowIndex, lColumnIndex).HtmlString = If(.Value Is Nothing OrElse .Value.ToString = String.Empty, "<span style='font-size:1pt'>&nbsp;</span>", .Value.ToString)
                Case DataTableCellValueType.Image
                  lImage = .Value
                  Me.SetCellContent(lTargetRange.GetEffectiveCell(lRowIndex, lColumnIndex), Nothing)
                  If lImage Is Nothing = False Then
                    With lTargetRange.GetEffectiveCell(lRowIndex, lColumnIndex)
                      Using lStream As New MemoryStream(ImageSupporter.ConvertToBytes(lImage, System.Drawing.Imaging.ImageFormat.Png))
                        ' The cell's value is cleared and the image is added as a picture anchored
                        ' at the cell at 100 percent scale; a Nothing image leaves the cell empty.
                        With lSheet.Pictures(lSheet.Pictures.Add(.Row, .Column, lStream))
                          .WidthScale = 100
                          .HeightScale = 100
                        End With
                      End Using
                    End With
                  End If
                Case DataTableCellValueType.Graphic
                  lGraphic = .Value
                  Me.SetCellContent(lTargetRange.GetEffectiveCell(lRowIndex, lColumnIndex), Nothing)
                  If lGraphic Is Nothing = False Then
                    With lTargetRange.GetEffectiveCell(lRowIndex, lColumnIndex)
                      Using lStream As New MemoryStream(ImageSupporter.ConvertToBytes(lGraphic.Image, System.Drawing.Imaging.ImageFormat.Png))
                        With lSheet.Pictures(lSheet.Pictures.Add(.Row, .Column, lStream))
                          ' Graphics are scaled by the inverse of their zoom factor, so a
                          ' ZoomFactor of 2 gives 50 percent.
                          .WidthScale = Decimal.Divide(Decimal.One, lGraphic.ZoomFactor) * CDec(100)
                          .HeightScale = Decimal.Divide(Decimal.One, lGraphic.ZoomFactor) * CDec(100)
                        End With
                      End Using
                    End With
                  End If
                Case DataTableCellValueType.Hyperlink
                  lCell = lTargetRange.GetEffectiveCell(lRowIndex, lColumnIndex)
                  If .Value Is Nothing Then
                    Me.SetCellContent(lCell, String.Empty)
                  Else
                    Me.SetCellContent(lCell, .Value.ToString)
                    ' A one-cell hyperlink is added only when a value exists; the style is set
                    ' again after the text has been written.
                    Me.GetWorksheet(pReference.WorksheetId).Hyperlinks.Add(lCell.Row, lCell.Column, 1, 1, .HyperlinkUrl)
                  End If
                  Me.SetStyle(lCell, .Style)
              End Select
            End With
          Next
        End With
      Next

      For lRowIndex As Integer = 0 To pTable.Rows.Count - 1
        For lColumnIndex As Integer = 0 To pTable.Rows(lRowIndex).Cells.Count - 1
          lInsertedCell = pTable.Rows(lRowIndex).Cells(lColumnIndex)
          ' Both flags use the same MergedCellCount. A vertical merge spans that many rows down
          ' from the cell and a horizontal one that many columns to the right, and each is
          ' followed by the cell's alignment for merged content.
          If lInsertedCell.MergeVertically Then
            lCell = lTargetRange.GetEffectiveCell(lRowIndex, lColumnIndex)
            Me.MergeCellsVertically(pReference.WorksheetId, lCell.Row, lCell.Column, lInsertedCell.MergedCellCount)
            With lCell
              lStyle = .GetStyle
              lStyle.VerticalAlignment = MicrosoftExcelWorkbook.ConvertToTextAlignmentType(lInsertedCell.VerticallyMergedCellsContentAlignment)
              .SetStyle(lStyle)
            End With
          End If
          If lInsertedCell.MergeHorizontally Then
            lCell = lTargetRange.GetEffectiveCell(lRowIndex, lColumnIndex)
            Me.MergeCellsHorizontally(pReference.WorksheetId, lCell.Row, lCell.Column, lInsertedCell.MergedCellCount)
            With lCell
              lStyle = .GetStyle
              lStyle.HorizontalAlignment = MicrosoftExcelWorkbook.ConvertToTextAlignmentType(lInsertedCell.HorizontallyMergedCellsContentAlignment)
              .SetStyle(lStyle)
            End With
          End If
        Next
      Next

      ' Automatic rows are autofitted over the table's sheet columns only; rows of the other
      ' height types keep their height.
      For lRowIndex As Integer = 0 To pTable.Rows.Count - 1
        lTableRow = pTable.Rows(lRowIndex)
        Select Case lTableRow.HeightType
          Case DataTableRowHeightType.Automatic
            lSheet.AutoFitRow(pReference.RowIndex + lRowIndex, pReference.ColumnIndex, lTargetRange.GetEffectiveColumnIndex(lRowIndex, pTable.Columns.Count - 1))
          Case DataTableRowHeightType.PixelsFromExpression
            lSheet.Cells.SetRowHeightPixel(pReference.RowIndex + lRowIndex, lTableRow.EvaluateHeightExpression)
        End Select
      Next

      ' Measures the pixel width that 255 characters give on column 0 as an upper limit, then
      ' restores column 0 to its previous pixel width.
      lMaxColumnWidth = lSheet.Cells.GetColumnWidthPixel(0)
      lSheet.Cells.SetColumnWidth(0, 255)
      lMaxAllowedColumnWidth = lSheet.Cells.GetColumnWidthPixel(0)
      lSheet.Cells.SetColumnWidthPixel(0, lMaxColumnWidth)

      For lColumnIndex As Integer = 0 To pTable.Columns.Count - 1
        With pTable.Columns(lColumnIndex)
          lRangeFirstColumnIndex = lTargetRange.GetEffectiveColumnIndex(0, lColumnIndex)

          ' Templates with pre-merged cells accept only DoNotSet widths. The check runs per column
          ' after the values have already been written, so a failure leaves the sheet partly
          ' filled.
          If lTargetRange.HadMergedCellsAtInitialization AndAlso .WidthType <> DataTableColumnWidthType.DoNotSet Then
            Throw New Exception("A table can not be written to a sheet area that has pre-merged cells in the template unless it has a column width type of 'Do Not Set'.")
          End If

          Select Case .WidthType
            Case DataTableColumnWidthType.PixelsFromExpression
              lSheet.Cells.SetColumnWidthPixel(lRangeFirstColumnIndex, System.Math.Min(lMaxAllowedColumnWidth, .EvaluateWidthExpression))
            Case DataTableColumnWidthType.PercentageFromExpression
              Throw New Exception("Percentage widths are not supported for table columns in Microsoft Excel.")
            Case DataTableColumnWidthType.Automatic
              lSheet.AutoFitColumns(lRangeFirstColumnIndex, lRangeFirstColumnIndex, New AutoFitterOptions With {.AutoFitMergedCellsType = AutoFitMergedCellsType.None, .AutoFitWrappedTextType = Aspose.Cells.AutoFitWrappedTextType.Paragraph})
              ' After the autofit the width gets 20 percent extra, so 80 pixels become 96, and it
              ' is always capped at lMaxAllowedColumnWidth.
              lSheet.Cells.SetColumnWidthPixel(lRangeFirstColumnIndex, System.Math.Min(lMaxAllowedColumnWidth, CInt(lSheet.Cells.GetColumnWidthPixel(lRangeFirstColumnIndex) * CDec(1.2))))
              ' Columns covered by the header filter, from lRangeLastColumnIndex onward, get
              ' another 25 pixels.
              If pTable.ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).CreateHeaderFilter AndAlso pTable.HasHeaderRows AndAlso lColumnIndex >= lRangeLastColumnIndex Then
                lSheet.Cells.SetColumnWidthPixel(lRangeFirstColumnIndex, System.Math.Min(lMaxAllowedColumnWidth, lSheet.Cells.GetColumnWidthPixel(lRangeFirstColumnIndex) + 25))
              End If
              ' The column is then widened to its widest image or graphic if that is wider still,
              ' again within the cap.
              For lRowIndex As Integer = 0 To pTable.Rows.Count - 1
                With pTable.Rows(lRowIndex).Cells(lColumnIndex)
                  If .Value Is Nothing = False Then
                    If .ValueType = DataTableCellValueType.Image OrElse .ValueType = DataTableCellValueType.Graphic Then
                      If .ValueType = DataTableCellValueType.Image Then
                        If CType(.Value, Image).Width > lSheet.Cells.GetColumnWidthPixel(lRangeFirstColumnIndex) Then
                          lSheet.Cells.SetColumnWidthPixel(lRangeFirstColumnIndex, System.Math.Min(lMaxAllowedColumnWidth, CType(.Value, Image).Width))
                        End If
                      End If
                      If .ValueType = DataTableCellValueType.Graphic Then
                        If CType(.Value, Graphic).IntendedWidth > lSheet.Cells.GetColumnWidthPixel(lRangeFirstColumnIndex) Then
                          lSheet.Cells.SetColumnWidthPixel(lRangeFirstColumnIndex, System.Math.Min(lMaxAllowedColumnWidth, CType(.Value, Graphic).IntendedWidth))
                        End If
                      End If
                    End If
                  End If
                End With
              Next
          End Select
        End With
      Next

      ' The deleted row is the one directly below the last table row, and it is registered as a
      ' deletion at that index.
      If pTable.ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).DeleteRowBelow Then
        lSheet.Cells.DeleteRows(pReference.RowIndex + pTable.Rows.Count, 1, True)
        lChanges.RegisterRowChange(True, pReference.RowIndex + pTable.Rows.Count, pReference.RowIndex + pTable.Rows.Count, 0, Integer.MaxValue)
      End If

      If pTable.ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).CreateHeaderFilter AndAlso pTable.HasHeaderRows Then
        If lRangeLastColumnIndex >= 0 Then
          With pTable.GetHeaderRows.Last
            ' The filter sits on the last header row and spans from the effective column of
            ' lRangeLastColumnIndex to that of the header row's last cell.
            lSheet.AutoFilter.SetRange(pReference.RowIndex + lRangeFirstRowIndex, lTargetRange.GetEffectiveCell(lRangeFirstRowIndex, lRangeLastColumnIndex).Column, lTargetRange.GetEffectiveCell(lRangeFirstRowIndex, .Cells.Count - 1).Column)
          End With
        End If
      End If

      ' Deletes the row just above the anchor and registers it; because this runs last, the whole
      ' table moves up one row afterwards.
      If pTable.ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).DeleteRowAbove Then
        lSheet.Cells.DeleteRows(pReference.RowIndex - 1, 1, True)
        lChanges.RegisterRowChange(True, pReference.RowIndex - 1, pReference.RowIndex - 1, 0, Integer.MaxValue)
      End If

      Return lChanges
    End Function

    ''' <summary>
    ''' Binds a chart to a table's data: column 0 supplies the categories and each further column
    ''' supplies one series. The chart's alternative text is cleared and its old data ranges are
    ''' blanked. The values go to a new hidden sheet, so each call adds another sheet. Only raw cell
    ''' values are allowed.
    ''' </summary>
    Private Sub SetChartContentToTable(ByVal pReference As WorkbookChartReference, ByVal pTable As QuabeTor.Server.Data.DataTable)
      Dim lChart As Chart = Nothing
      Dim lSeries As Series = Nothing
      Dim lSheet As Worksheet = Nothing
      Dim lCategoryColumnDataType As Type = Nothing
      Dim lColumnValues() As Object = Nothing

      pTable.ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).MsoChartSettings.PrepareTable(pTable)
      lChart = Me.GetChart(pReference)

      lChart.ChartObject.AlternativeText = String.Empty

      ' A time-scale category axis requests the category values as Date; the other category types
      ' leave the type open (Nothing).
      Select Case lChart.CategoryAxis.CategoryType
        Case CategoryType.AutomaticScale, CategoryType.CategoryScale
          lCategoryColumnDataType = Nothing
        Case CategoryType.TimeScale
          lCategoryColumnDataType = GetType(Date)
      End Select

      Me.DeleteChartRanges(lChart)

      ' The helper sheet is hidden and its name is made from a new GUID through
      ' CreateSafeSheetName, so it differs from the existing sheet names.
      lSheet = Me.Workbook.Worksheets.Add(CellsHelper.CreateSafeSheetName(System.Guid.NewGuid.ToString))
      lSheet.IsVisible = False
      lColumnValues = pTable.GetColumnValues(lCategoryColumnDataType, 0, System.Globalization.CultureInfo.InvariantCulture)

      ' Category values start at row 1 of column A, which leaves row 0 for the headers written
      ' below.
      For lIndex As Integer = 0 To lColumnValues.Count - 1
        Me.GetCell(lSheet.UniqueId, lIndex + 1, 0).PutValue(lColumnValues(lIndex))
      Next

      ' Columns from 1 onward are written at the same row index as in the table, so table row 0
      ' lands in sheet row 0 and provides the series names.
      For lRowIndex As Integer = 0 To pTable.Rows.Count - 1
        With pTable.Rows(lRowIndex)
          For lCellIndex As Integer = 1 To .Cells.Count - 1
            With .Cells(lCellIndex)
              If .ValueType <> DataTableCellValueType.Raw Then Throw New Exception("Only raw values can be used as chart data.")
              Me.GetCell(lSheet.UniqueId, lRowIndex, lCellIndex).PutValue(.Value)
            End With
          Next
        End With
      Next

      ' Existing series are reused by position and missing ones are added; series beyond the
      ' table's value columns stay as they are. Example: 3 columns and 5 rows give series values
      ' B2:B5 and C2:C5, names B1 and C1, and categories A2:A5 on the helper sheet.
      ' GetColumnRangeName and GetCellName take the column before the row, unlike GetCell.
      For lColumnIndex As Integer = 0 To pTable.Columns.Count - 2
        If lChart.NSeries.Count >= lColumnIndex + 1 Then
          lSeries = lChart.NSeries(lColumnIndex)
          lSeries.Values = Me.GetColumnRangeName(lSheet.UniqueId, lColumnIndex + 1, 1, pTable.Rows.Count - 1)
        Else
          lChart.NSeries.Add(Me.GetColumnRangeName(lSheet.UniqueId, lColumnIndex + 1, 1, pTable.Rows.Count - 1), True)
          lSeries = lChart.NSeries.Last
        End If
        ' The series name is a formula that refers to its column's header cell in row 0.
        lSeries.Name = "=" & Me.GetCellName(lSheet.UniqueId, lColumnIndex + 1, 0)
      Next

      ' The categories are rows 1 to Rows.Count - 1 of column A on the helper sheet.
      lChart.NSeries.CategoryData = Me.GetColumnRangeName(lSheet.UniqueId, 0, 1, pTable.Rows.Count - 1)

      Me.ApplyChartSettings(lChart, pTable.ExportSettings.CastAs(Of MicrosoftExcelDataTableExportSettings).MsoChartSettings)
    End Sub

    Private Function IsPartOfPivotTable(ByVal pCell As Cell, ByVal pTables As IEnumerable(Of PivotTable)) As Boolean
      For Each lTable As PivotTable In pTables
        If Me.IsPartOfPivotTable(pCell, lTable) Then
          Return True
        End If
      Next

      Return False
    End Function

    ''' <summary>
    ''' A cell counts as part of a pivot table if it falls inside its data body or inside either of
    ''' its table ranges.
    ''' </summary>
    Private Function IsPartOfPivotTable(ByVal pCell As Cell, ByVal pTable As PivotTable) As Boolean
      If Me.IsPartOfCellArea(pCell, pTable.DataBodyRange) Then Return True
      If Me.IsPartOfCellArea(pCell, pTable.TableRange1) Then Return True
      If Me.IsPartOfCellArea(pCell, pTable.TableRange2) Then Return True

      Return False
    End Function

    ''' <summary>
    ''' Breaks up every doubled bracket or brace by inserting ChrW(160) between the two characters,
    ''' so {{a}} becomes { + ChrW(160) + {a} + ChrW(160) + }. GetOriginalText reverses this and is
    ''' run by GetContent.
    ''' </summary>
    Private Shared Function GetSafeText(ByVal pText As String) As String
      Return pText.Replace("[[", "[" & ChrW(160) & "[").Replace("]]", "]" & ChrW(160) & "]").Replace("{{", "{" & ChrW(160) & "{").Replace("}}", "}" & ChrW(160) & "}")
    End Function

    ''' <summary>
    ''' Reverses GetSafeText. A sheet value that already contained these padded pairs is also turned
    ''' into doubled brackets here.
    ''' </summary>
    Private Shared Function GetOriginalText(ByVal pSafeText As String) As String
      Return pSafeText.Replace("[" & ChrW(160) & "[", "[[").Replace("]" & ChrW(160) & "]", "]]").Replace("{" & ChrW(160) & "{", "{{").Replace("}" & ChrW(160) & "}", "}}")
    End Function

#End Region

#Region "Copy style"

    ''' <summary>
    ''' Copies a style between any two cells, possibly on different sheets. After Style.Copy, the
    ''' border colour, theme colour and line style of every border type are copied again explicitly,
    ''' each only where the source returns a border object.
    ''' </summary>
    Friend Sub CopyStyle(ByVal pSourceWorksheetId As String, ByVal pSourceRowIndex As Integer, ByVal pSourceColumnIndex As Integer, ByVal pTargetWorksheetId As String, ByVal pTargetRowIndex As Integer, ByVal pTargetColumnIndex As Integer)
      Dim lSourceStyle As Aspose.Cells.Style = Nothing
      Dim lTargetCell As Cell = Nothing
      Dim lTargetStyle As Aspose.Cells.Style = Nothing

      lSourceStyle = Me.GetCell(pSourceWorksheetId, pSourceRowIndex, pSourceColumnIndex).GetStyle
      lTargetCell = Me.GetCell(pTargetWorksheetId, pTargetRowIndex, pTargetColumnIndex)
      lTargetStyle = lTargetCell.GetStyle
      lTargetStyle.Copy(lSourceStyle)

      ' Enum.GetValues walks every value of BorderType, and the same copy steps run for each one.
      For Each lBorderType As Object In System.Enum.GetValues(GetType(BorderType))
        If lSourceStyle.Borders(CType(lBorderType, BorderType)) Is Nothing = False Then
          lTargetStyle.Borders(CType(lBorderType, BorderType)).ArgbColor = lSourceStyle.Borders(CType(lBorderType, BorderType)).ArgbColor
          If lSourceStyle.Borders(CType(lBorderType, BorderType)).ThemeColor Is Nothing = False Then lTargetStyle.Borders(CType(lBorderType, BorderType)).ThemeColor = lSourceStyle.Borders(CType(lBorderType, BorderType)).ThemeColor
          lTargetStyle.Borders(CType(lBorderType, BorderType)).Color = lSourceStyle.Borders(CType(lBorderType, BorderType)).Color
          lTargetStyle.Borders(CType(lBorderType, BorderType)).LineStyle = lSourceStyle.Borders(CType(lBorderType, BorderType)).LineStyle
        End If
      Next

      lTargetCell.SetStyle(lTargetStyle)
    End Sub

#End Region

#End Region

#End Region

#Region "Get style"

    Friend Function GetStyle(ByVal pCellReference As WorkbookCellReference) As EffectiveDataTableCellStyle
      Return Me.GetStyle(Me.GetCell(pCellReference))
    End Function

    ''' <summary>
    ''' Reads a cell's library style into the table style model and sets every property it covers
    ''' explicitly; WrapText is not read. Numbers and dates with General alignment report right
    ''' alignment, and everything else reports left.
    ''' </summary>
    Friend Function GetStyle(ByVal pCell As Cell) As EffectiveDataTableCellStyle
      Dim lCellStyle As Aspose.Cells.Style = pCell.GetStyle
      Dim lBackgroundPattern As TexturePattern = TexturePattern.None
      Dim lWorkbookStyle As New EffectiveDataTableCellStyle

      With lWorkbookStyle
        .FontName.SetValue(lCellStyle.Font.Name)
        .FontSize.SetValue(lCellStyle.Font.Size)
        .FontBold.SetValue(lCellStyle.Font.IsBold)
        .FontItalic.SetValue(lCellStyle.Font.IsItalic)
        ' Any underline kind other than None reads as underlined.
        Select Case lCellStyle.Font.Underline
          Case FontUnderlineType.None
            .FontUnderlined.SetValue(False)
          Case Else
            .FontUnderlined.SetValue(True)
        End Select
        .TextColor.SetValue(lCellStyle.Font.Color)

        ' An empty custom format becomes DoNotSet. Otherwise D and Y are lowered, so DD.MM.YYYY
        ' reads as dd.MM.yyyy, while other letters such as M keep their case.
        If lCellStyle.Custom = String.Empty Then
          .Format.SetDoNotSet()
        Else
          .Format.SetValue(lCellStyle.Custom.Replace("D", "d").Replace("Y", "y"))
        End If

        Select Case lCellStyle.HorizontalAlignment
          Case TextAlignmentType.General
            .HorizontalContentAlignment.SetValue(MicrosoftExcelWorkbook.GetDefaultHorizontalContentAlignment(pCell.Type))
          Case Else
            .HorizontalContentAlignment.SetValue(MicrosoftExcelWorkbook.ConvertToHorizontalContentAlignment(lCellStyle.HorizontalAlignment))
        End Select
        .VerticalContentAlignment.SetValue(MicrosoftExcelWorkbook.ConvertToVerticalContentAlignment(lCellStyle.VerticalAlignment))

        lBackgroundPattern = MicrosoftExcelWorkbook.ConvertToTexturePattern(lCellStyle.Pattern)
        .BackgroundPattern.SetValue(lBackgroundPattern)
        ' The background colour is reported only when there is a pattern, and it is taken from
        ' ForegroundColor, the property the library uses for the fill pattern's colour.
        If lBackgroundPattern = TexturePattern.None Then
          .BackgroundColor.SetDoNotSet()
        Else
          .BackgroundColor.SetValue(lCellStyle.ForegroundColor)
        End If

        ' Line type and width are both derived from the single LineStyle value, so MediumDashed
        ' reads as dashed with width 2.
        .TopBorderLineType.SetValue(MicrosoftExcelWorkbook.ConvertToBorderLineType(lCellStyle.Borders(BorderType.TopBorder).LineStyle))
        .TopBorderWidth.SetValue(MicrosoftExcelWorkbook.ConvertToBorderWidth(lCellStyle.Borders(BorderType.TopBorder).LineStyle))
        .TopBorderColor.SetValue(lCellStyle.Borders(BorderType.TopBorder).Color)

        .BottomBorderLineType.SetValue(MicrosoftExcelWorkbook.ConvertToBorderLineType(lCellStyle.Borders(BorderType.BottomBorder).LineStyle))
        .BottomBorderWidth.SetValue(MicrosoftExcelWorkbook.ConvertToBorderWidth(lCellStyle.Borders(BorderType.BottomBorder).LineStyle))
        .BottomBorderColor.SetValue(lCellStyle.Borders(BorderType.BottomBorder).Color)

        .LeftBorderLineType.SetValue(MicrosoftExcelWorkbook.ConvertToBorderLineType(lCellStyle.Borders(BorderType.LeftBorder).LineStyle))
        .LeftBorderWidth.SetValue(MicrosoftExcelWorkbook.ConvertToBorderWidth(lCellStyle.Borders(BorderType.LeftBorder).LineStyle))
        .LeftBorderColor.SetValue(lCellStyle.Borders(BorderType.LeftBorder).Color)

        .RightBorderLineType.SetValue(MicrosoftExcelWorkbook.ConvertToBorderLineType(lCellStyle.Borders(BorderType.RightBorder).LineStyle))
        .RightBorderWidth.SetValue(MicrosoftExcelWorkbook.ConvertToBorderWidth(lCellStyle.Borders(BorderType.RightBorder).LineStyle))
        .RightBorderColor.SetValue(lCellStyle.Borders(BorderType.RightBorder).Color)
      End With

      Return lWorkbookStyle
    End Function

#End Region

#Region "Set style"

    Private Sub SetStyle(ByVal pCellReference As WorkbookCellReference, ByVal pStyle As EffectiveDataTableCellStyle)
      Me.SetStyle(Me.GetCell(pCellReference), pStyle)
    End Sub

    ''' <summary>
    ''' Applies only the properties marked applicable, on top of the cell's current style, and
    ''' writes the style back once at the end.
    ''' </summary>
    Private Sub SetStyle(ByVal pCell As Cell, ByVal pStyle As EffectiveDataTableCellStyle)
      Dim lCellStyle As Aspose.Cells.Style = Nothing
      Dim lBooleanValue As Boolean = Nothing

      lCellStyle = pCell.GetStyle

      With lCellStyle
        If pStyle.FontName.IsApplicable Then
          .Font.Name = pStyle.FontName.Value
        End If

        If pStyle.FontSize.IsApplicable Then
          .Font.Size = pStyle.FontSize.Value
        End If

        If pStyle.FontBold.IsApplicable Then
          .Font.IsBold = pStyle.FontBold.Value
        End If

        If pStyle.FontItalic.IsApplicable Then
          .Font.IsItalic = pStyle.FontItalic.Value
        End If

        ' True sets a single underline, and False removes any underline.
        If pStyle.FontUnderlined.IsApplicable Then
          lBooleanValue = pStyle.FontUnderlined.Value
          If lBooleanValue Then
            If lBooleanValue = True Then
              .Font.Underline = FontUnderlineType.Single
            End If
          Else
            .Font.Underline = FontUnderlineType.None
          End If
        End If

        If pStyle.TextColor.IsApplicable Then
          .Font.Color = pStyle.TextColor.Value
        End If

        If pStyle.WrapText.IsApplicable Then
          .IsTextWrapped = pStyle.WrapText.Value
        End If

        If pStyle.Format.IsApplicable Then
          .Custom = Me.GetFixedFormatString(pStyle.Format.Value)
        End If

        If pStyle.HorizontalContentAlignment.IsApplicable Then
          .HorizontalAlignment = MicrosoftExcelWorkbook.ConvertToTextAlignmentType(pStyle.HorizontalContentAlignment.Value)
        End If

        If pStyle.VerticalContentAlignment.IsApplicable Then
          .VerticalAlignment = MicrosoftExcelWorkbook.ConvertToTextAlignmentType(pStyle.VerticalContentAlignment.Value)
        End If

        If pStyle.BackgroundColor.IsApplicable Then
          .ForegroundColor = pStyle.BackgroundColor.Value
        End If

        If pStyle.BackgroundPattern.IsApplicable Then
          .Pattern = MicrosoftExcelWorkbook.ConvertToBackgroundType(pStyle.BackgroundPattern.Value)
        End If

        ' Border type and width combine into one LineStyle. When only one of the two is
        ' applicable, the other is read from the current LineStyle, so a Medium border given
        ' SingleDashed without a width keeps width 2 and becomes MediumDashed.
        With .Borders(BorderType.TopBorder)
          If pStyle.TopBorderLineType.IsApplicable Then
            If pStyle.TopBorderWidth.IsApplicable Then
              .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(pStyle.TopBorderLineType.Value, pStyle.TopBorderWidth.Value)
            Else
              .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(pStyle.TopBorderLineType.Value, MicrosoftExcelWorkbook.ConvertToBorderWidth(.LineStyle))
            End If
          ElseIf pStyle.TopBorderWidth.IsApplicable Then
            .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(MicrosoftExcelWorkbook.ConvertToBorderLineType(.LineStyle), pStyle.TopBorderWidth.Value)
          End If
          If pStyle.TopBorderColor.IsApplicable Then
            .Color = pStyle.TopBorderColor.Value
          End If
        End With
        With .Borders(BorderType.BottomBorder)
          If pStyle.BottomBorderLineType.IsApplicable Then
            If pStyle.BottomBorderWidth.IsApplicable Then
              .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(pStyle.BottomBorderLineType.Value, pStyle.BottomBorderWidth.Value)
            Else
              .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(pStyle.BottomBorderLineType.Value, MicrosoftExcelWorkbook.ConvertToBorderWidth(.LineStyle))
            End If
          ElseIf pStyle.BottomBorderWidth.IsApplicable Then
            .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(MicrosoftExcelWorkbook.ConvertToBorderLineType(.LineStyle), pStyle.BottomBorderWidth.Value)
          End If
          If pStyle.BottomBorderColor.IsApplicable Then
            .Color = pStyle.BottomBorderColor.Value
          End If
        End With
        With .Borders(BorderType.LeftBorder)
          If pStyle.LeftBorderLineType.IsApplicable Then
            If pStyle.LeftBorderWidth.IsApplicable Then
              .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(pStyle.LeftBorderLineType.Value, pStyle.LeftBorderWidth.Value)
            Else
              .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(pStyle.LeftBorderLineType.Value, MicrosoftExcelWorkbook.ConvertToBorderWidth(.LineStyle))
            End If
          ElseIf pStyle.LeftBorderWidth.IsApplicable Then
            .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(MicrosoftExcelWorkbook.ConvertToBorderLineType(.LineStyle), pStyle.LeftBorderWidth.Value)
          End If
          If pStyle.LeftBorderColor.IsApplicable Then
            .Color = pStyle.LeftBorderColor.Value
          End If
        End With
        With .Borders(BorderType.RightBorder)
          If pStyle.RightBorderLineType.IsApplicable Then
            If pStyle.RightBorderWidth.IsApplicable Then
              .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(pStyle.RightBorderLineType.Value, pStyle.RightBorderWidth.Value)
            Else
              .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(pStyle.RightBorderLineType.Value, MicrosoftExcelWorkbook.ConvertToBorderWidth(.LineStyle))
            End If
          ElseIf pStyle.RightBorderWidth.IsApplicable Then
            .LineStyle = MicrosoftExcelWorkbook.ConvertToCellBorderType(MicrosoftExcelWorkbook.ConvertToBorderLineType(.LineStyle), pStyle.RightBorderWidth.Value)
          End If
          If pStyle.RightBorderColor.IsApplicable Then
            .Color = pStyle.RightBorderColor.Value
          End If
        End With
      End With

      pCell.SetStyle(lCellStyle)
    End Sub

    ''' <summary>
    ''' Escapes the letters C, H and F in the format so that each one is written as a literal
    ''' character rather than read as a format code.
    ''' </summary>
    Private Function GetFixedFormatString(ByVal pFormatString As String) As String
      Return pFormatString.Replace("CHF", "\C\H\F")
    End Function

#End Region

#Region "Convert"

    ''' <summary>
    ''' Maps sections to the page setup API's indices: left 0, centre 1, right 2.
    ''' </summary>
    Private Shared Function ConvertToPageSetupSection(ByVal pSection As MicrosoftExcelWorkbookPageSetupAreaSection) As Integer
      Select Case pSection
        Case MicrosoftExcelWorkbookPageSetupAreaSection.Left
          Return 0
        Case MicrosoftExcelWorkbookPageSetupAreaSection.Center
          Return 1
        Case MicrosoftExcelWorkbookPageSetupAreaSection.Right
          Return 2
        Case Else
          Throw New Exception("The page setup area section '" & pSection.ToString & "' is not supported.")
      End Select
    End Function

    ''' <summary>
    ''' Builds a library border style from a line type and width. A width of 0 or less always gives
    ''' None. Solid lines map 1 to Thin, 2 to Medium and anything larger to Thick; dashed lines map
    ''' 1 to Dashed and more to MediumDashed; dotted and double lines ignore the width.
    ''' </summary>
    Private Shared Function ConvertToCellBorderType(ByVal pBorderType As QuabeTor.Server.Data.LineType, ByVal pWidth As Integer) As CellBorderType
      If pWidth <= 0 Then
        Return CellBorderType.None
      Else
        Select Case pBorderType
          Case QuabeTor.Server.Data.LineType.None
            Return CellBorderType.None
          Case QuabeTor.Server.Data.LineType.SingleSolid
            Select Case pWidth
              Case 1
                Return CellBorderType.Thin
              Case 2
                Return CellBorderType.Medium
              Case Else
                Return CellBorderType.Thick
            End Select
          Case QuabeTor.Server.Data.LineType.SingleDotted
            Return CellBorderType.Dotted
          Case QuabeTor.Server.Data.LineType.SingleDashed
            Select Case pWidth
              Case 1
                Return CellBorderType.Dashed
              Case Else
                Return CellBorderType.MediumDashed
            End Select
          Case QuabeTor.Server.Data.LineType.DoubleSolid
            Return CellBorderType.Double
          Case Else
            Return CellBorderType.None
        End Select
      End If
    End Function

    ''' <summary>
    ''' Reduces the library's border kinds to four line types, with dash-dot variants counted as
    ''' dashed and dash-dot-dot as dotted. Combined with ConvertToCellBorderType, a Hair border
    ''' comes back as Thin and DashDot comes back as Dashed.
    ''' </summary>
    Friend Shared Function ConvertToBorderLineType(ByVal pCellBorderType As CellBorderType) As QuabeTor.Server.Data.LineType
      Select Case pCellBorderType
        Case CellBorderType.None
          Return QuabeTor.Server.Data.LineType.None
        Case CellBorderType.Dashed, CellBorderType.MediumDashed, CellBorderType.DashDot, CellBorderType.MediumDashDot, CellBorderType.SlantedDashDot
          Return QuabeTor.Server.Data.LineType.SingleDashed
        Case CellBorderType.Dotted, CellBorderType.DashDotDot, CellBorderType.MediumDashDotDot
          Return QuabeTor.Server.Data.LineType.SingleDotted
        Case CellBorderType.Double
          Return QuabeTor.Server.Data.LineType.DoubleSolid
        Case CellBorderType.Thin, CellBorderType.Medium, CellBorderType.Thick, CellBorderType.Hair
          Return QuabeTor.Server.Data.LineType.SingleSolid
        Case Else
          Return QuabeTor.Server.Data.LineType.None
      End Select
    End Function

    ''' <summary>
    ''' Returns width 1, 2 or 3 by border kind; None and unlisted kinds give 0.
    ''' </summary>
    Friend Shared Function ConvertToBorderWidth(ByVal pCellBorderType As CellBorderType) As Integer
      Select Case pCellBorderType
        Case CellBorderType.None
          Return 0
        Case CellBorderType.Thin, CellBorderType.Dashed, CellBorderType.Dotted, CellBorderType.Double, CellBorderType.Hair, CellBorderType.DashDot, CellBorderType.DashDotDot, CellBorderType.SlantedDashDot
          Return 1
        Case CellBorderType.Medium, CellBorderType.MediumDashed, CellBorderType.MediumDashDot, CellBorderType.MediumDashDotDot
          Return 2
        Case CellBorderType.Thick
          Return 3
        Case Else
          Return 0
      End Select
    End Function

    ''' <summary>
    ''' Alignment used when a cell's horizontal alignment is General: numbers and dates go right,
    ''' everything else left.
    ''' </summary>
    Friend Shared Function GetDefaultHorizontalContentAlignment(ByVal pCellValueType As CellValueType) As HorizontalContentAlignment
      Select Case pCellValueType
        Case CellValueType.IsNumeric, CellValueType.IsDateTime
          Return HorizontalContentAlignment.Right
        Case Else
          Return HorizontalContentAlignment.Left
      End Select
    End Function

    Friend Shared Function ConvertToHorizontalContentAlignment(ByVal pAlignment As TextAlignmentType) As HorizontalContentAlignment
      Select Case pAlignment
        Case TextAlignmentType.Left
          Return HorizontalContentAlignment.Left
        Case TextAlignmentType.Center
          Return HorizontalContentAlignment.Centered
        Case TextAlignmentType.Right
          Return HorizontalContentAlignment.Right
        Case TextAlignmentType.Justify
          Return HorizontalContentAlignment.Justified
        Case Else
          Return HorizontalContentAlignment.Left
      End Select
    End Function

    Friend Shared Function ConvertToTextAlignmentType(ByVal pAlignment As VerticalContentAlignment) As TextAlignmentType
      Select Case pAlignment
        Case VerticalContentAlignment.Top
          Return TextAlignmentType.Top
        Case VerticalContentAlignment.Middle
          Return TextAlignmentType.Center
        Case VerticalContentAlignment.Bottom
          Return TextAlignmentType.Bottom
        Case Else
          Return TextAlignmentType.Top
      End Select
    End Function

    Friend Shared Function ConvertToTextAlignmentType(ByVal pAlignment As HorizontalContentAlignment) As TextAlignmentType
      Select Case pAlignment
        Case HorizontalContentAlignment.Left
          Return TextAlignmentType.Left
        Case HorizontalContentAlignment.Centered
          Return TextAlignmentType.Center
        Case HorizontalContentAlignment.Right
          Return TextAlignmentType.Right
        Case HorizontalContentAlignment.Justified
          Return TextAlignmentType.Justify
        Case Else
          Return TextAlignmentType.Left
      End Select
    End Function

    Friend Shared Function ConvertToVerticalContentAlignment(ByVal pAlignment As TextAlignmentType) As VerticalContentAlignment
      Select Case pAlignment
        Case TextAlignmentType.Top
          Return VerticalContentAlignment.Top
        Case TextAlignmentType.Center
          Return VerticalContentAlignment.Middle
        Case TextAlignmentType.Bottom
          Return VerticalContentAlignment.Bottom
        Case Else
          Return VerticalContentAlignment.Top
      End Select
    End Function

    ''' <summary>
    ''' Writes only the thin stripe variants, while ConvertToTexturePattern accepts both thick and
    ''' thin, so a HorizontalStripe fill that is read and written back becomes ThinHorizontalStripe.
    ''' </summary>
    Friend Shared Function ConvertToBackgroundType(ByVal pPattern As TexturePattern) As BackgroundType
      Select Case pPattern
        Case TexturePattern.None
          Return BackgroundType.None
        Case TexturePattern.Solid
          Return BackgroundType.Solid
        Case TexturePattern.HorizontalStripes
          Return BackgroundType.ThinHorizontalStripe
        Case TexturePattern.VerticalStripes
          Return BackgroundType.ThinVerticalStripe
        Case TexturePattern.DiagonalUpwardStripes
          Return BackgroundType.ThinDiagonalStripe
        Case TexturePattern.DiagonalDownwardStripes
          Return BackgroundType.ThinReverseDiagonalStripe
        Case Else
          Return BackgroundType.None
      End Select
    End Function

    Friend Shared Function ConvertToTexturePattern(ByVal pBackgroundType As BackgroundType) As TexturePattern
      Select Case pBackgroundType
        Case BackgroundType.None
          Return TexturePattern.None
        Case BackgroundType.Solid
          Return TexturePattern.Solid
        Case BackgroundType.HorizontalStripe, BackgroundType.ThinHorizontalStripe
          Return TexturePattern.HorizontalStripes
        Case BackgroundType.VerticalStripe, BackgroundType.ThinVerticalStripe
          Return TexturePattern.VerticalStripes
        Case BackgroundType.DiagonalStripe, BackgroundType.ThinDiagonalStripe
          Return TexturePattern.DiagonalUpwardStripes
        Case BackgroundType.ReverseDiagonalStripe, BackgroundType.ThinReverseDiagonalStripe
          Return TexturePattern.DiagonalDownwardStripes
        Case Else
          Return TexturePattern.None
      End Select
    End Function

#End Region

#Region "References"

    ''' <summary>
    ''' Quoted, sheet-qualified A1 name; the arguments are column and then row, so column 1, row 0
    ''' on a sheet named Data gives 'Data'!B1.
    ''' </summary>
    Private Function GetCellName(ByVal pWorksheetId As String, ByVal pColumnIndex As Integer, ByVal pRowIndex As Integer) As String
      Return "'" & Me.GetWorksheet(pWorksheetId).Name & "'!" & CellsHelper.CellIndexToName(pRowIndex, pColumnIndex)
    End Function

    ''' <summary>
    ''' Single-column range from pRowIndex to pRowIndex2 inclusive, so column 0 with rows 1 to 4
    ''' gives 'Data'!A2:A5.
    ''' </summary>
    Private Function GetColumnRangeName(ByVal pWorksheetId As String, ByVal pColumnIndex As Integer, ByVal pRowIndex As Integer, ByVal pRowIndex2 As Integer) As String
      Return "'" & Me.GetWorksheet(pWorksheetId).Name & "'!" & CellsHelper.CellIndexToName(pRowIndex, pColumnIndex) & ":" & CellsHelper.CellIndexToName(pRowIndex2, pColumnIndex)
    End Function

    ''' <summary>
    ''' Repoints references on one sheet from one sheet name to another, in cell formulas, pivot
    ''' table data sources, and chart series and category ranges. Both names are looked up from
    ''' their Ids, so both sheets must exist.
    ''' </summary>
    Friend Sub ReplaceSheetReferences(ByVal pSheetId As String, ByVal pFromSheetId As String, ByVal pToSheetId As String)
      Dim lFromSheetName As String = Me.GetWorksheetName(pFromSheetId)
      Dim lToSheetName As String = Me.GetWorksheetName(pToSheetId)
      Dim lNewFormula As String = String.Empty
      Dim lHasReplaced As Boolean = False
      Dim lPivotTableDataSource As New List(Of String)

      With Me.GetWorksheet(pSheetId)
        For Each lCell As Cell In .Cells
          If lCell.IsFormula Then
            lNewFormula = Me.ReplaceSheetReference(lCell.Formula, lFromSheetName, lToSheetName, lHasReplaced)
            If lHasReplaced Then
              lCell.Formula = lNewFormula
            End If
          End If
        Next

        For Each lPivotTable As PivotTable In .PivotTables
          lPivotTableDataSource.Clear()
          ' The data source array is rebuilt entry by entry and always assigned back, whether or
          ' not any entry changed.
          For lIndex As Integer = 0 To lPivotTable.DataSource.Count - 1
            lNewFormula = Me.ReplaceSheetReference(lPivotTable.DataSource(lIndex), lFromSheetName, lToSheetName, lHasReplaced)
            If lHasReplaced Then
              lPivotTableDataSource.Add(lNewFormula)
            Else
              lPivotTableDataSource.Add(lPivotTable.DataSource(lIndex))
            End If
          Next
          lPivotTable.DataSource = lPivotTableDataSource.ToArray
        Next

        For Each lChart As Chart In .Charts
          For Each lSeries As Series In lChart.NSeries
            lNewFormula = Me.ReplaceSheetReference(lSeries.Values, lFromSheetName, lToSheetName, lHasReplaced)
            If lHasReplaced Then lSeries.Values = lNewFormula
          Next
          If lChart.NSeries.CategoryData Is Nothing = False Then
            lNewFormula = Me.ReplaceSheetReference(lChart.NSeries.CategoryData, lFromSheetName, lToSheetName, lHasReplaced)
            If lHasReplaced Then lChart.NSeries.CategoryData = lNewFormula
          End If
          If lChart.NSeries.SecondCategoryData Is Nothing = False Then
            lNewFormula = Me.ReplaceSheetReference(lChart.NSeries.SecondCategoryData, lFromSheetName, lToSheetName, lHasReplaced)
            If lHasReplaced Then lChart.NSeries.SecondCategoryData = lNewFormula
          End If
        Next
      End With
    End Sub

    ''' <summary>
    ''' Replaces references to a sheet name inside a formula and leaves string literals alone. The
    ''' formula is split into alternating literal and non-literal parts, with doubled quotes kept
    ''' inside their literal, and only the non-literal parts are searched. Example:
    ''' =Data!A1&amp;"Data!x" with Data renamed to Summary gives ='Summary'!A1&amp;"Data!x".
    ''' pHasReplaced tells the caller whether anything changed.
    ''' </summary>
    Private Function ReplaceSheetReference(ByVal pFormula As String, ByVal pFromSheetName As String, ByVal pToSheetName As String, ByRef pHasReplaced As Boolean) As String
      Dim lChar As String = String.Empty
      Dim lIndex As Integer = 0
      Dim lNextChar As String = String.Empty
      Dim lPart As String = String.Empty
      Dim lParts As New List(Of String)
      Dim lStringPartIndices As New List(Of Integer)
      Dim lInStringPart As Boolean = False
      Dim lToPattern As String = String.Empty
      Dim lPatterns() As String = Nothing
      Dim lFixedSheetName As String = String.Empty
      Dim lFixedToSheetName As String = String.Empty

      pHasReplaced = False

      ' Apostrophes are doubled as in quoted sheet names, so a name such as Sales'24 is searched
      ' as Sales''24.
      lFixedSheetName = pFromSheetName.Replace("'", "''")
      lFixedToSheetName = pToSheetName.Replace("'", "''")

      ' A formula that does not contain the name at all is returned unchanged, with pHasReplaced
      ' False.
      If pFormula.Contains(lFixedSheetName) = False Then
        Return pFormula
      Else
        'Ex. '255'!B4+'255'!L3&'255'!J4
        Do While lIndex < pFormula.Length
          lChar = pFormula(lIndex)
          If lIndex < pFormula.Length - 1 Then
            lNextChar = pFormula(lIndex + 1)
          Else
            lNextChar = String.Empty
          End If
          ' Inside a literal, a doubled quote is an escaped quote and stays in the part. A single
          ' quote closes the literal and records the part's index as a literal.
          If lInStringPart Then
            If lChar = """"c AndAlso lNextChar = """"c Then
              lPart &= lChar & lNextChar
              lIndex += 2
            ElseIf lChar = """"c AndAlso lNextChar <> """"c Then
              lPart &= lChar
              lParts.Add(lPart)
              lPart = String.Empty
              lStringPartIndices.Add(lParts.Count - 1)
              lInStringPart = False
              lIndex += 1
            Else
              lPart &= lChar
              lIndex += 1
            End If
          ElseIf lInStringPart = False Then
            ' An opening quote ends the current non-literal part, if any text has gathered, and
            ' starts a literal that includes the quote itself.
            If lChar = """"c Then
              If lPart.Length <> 0 Then
                lParts.Add(lPart)
              End If
              lPart = lChar
              lInStringPart = True
              lIndex += 1
            Else
              lPart &= lChar
              lIndex += 1
            End If
          End If
        Loop

        If lPart.Length > 0 Then
          lParts.Add(lPart)
        End If

        ' Two forms are matched: unquoted Name! and quoted 'Name'!. The lookbehind excludes a
        ' letter, digit, underscore, dot or apostrophe before the name, so Data! does not match
        ' inside MyData!. Both forms are replaced by the quoted form of the new name.
        lPatterns = {"(?<![\w.'])" & Regex.Escape(pFromSheetName & "!"), "(?<![\w.'])" & Regex.Escape("'" & lFixedSheetName & "'!")}
        lToPattern = "'" & lFixedToSheetName & "'!"
        For lIndex = 0 To lParts.Count - 1
          If lStringPartIndices.Contains(lIndex) = False Then
            For Each lFromPattern As String In lPatterns
              If Regex.IsMatch(lParts(lIndex), lFromPattern) Then
                pHasReplaced = True
                ' The replacement is given as a function, so characters such as $ in the new name
                ' are not read as substitution tokens. Only the first pattern that matches a part
                ' is applied to it.
                lParts(lIndex) = Regex.Replace(lParts(lIndex), lFromPattern, Function(pMatch As Match) lToPattern)
                Exit For
              End If
            Next
          End If
        Next

        Return String.Join(String.Empty, lParts)
      End If
    End Function

#End Region

#Region "Row and column layout"

    ''' <summary>
    ''' For every cell on every sheet whose whole value equals the tag, compared case-sensitively
    ''' and not as a regex, clears the value and autofits that row. Clearing the value is what ends
    ''' the loop; otherwise Find would keep returning the same cell.
    ''' </summary>
    Friend Sub AutoAdjustRowHeights(ByVal pTagName As String)
      Dim lFoundCell As Cell = Nothing
      Dim lOptions As FindOptions = Nothing

      lOptions = New FindOptions
      lOptions.CaseSensitive = True
      lOptions.ConvertNumericData = False
      lOptions.LookAtType = LookAtType.EntireContent
      lOptions.LookInType = LookInType.Values
      lOptions.RegexKey = False

      For Each lSheet As Worksheet In Me.Workbook.Worksheets
        Do
          lFoundCell = lSheet.Cells.Find(pTagName, Nothing, lOptions)
          If lFoundCell Is Nothing Then Exit Do
          lFoundCell.Value = Nothing
          lSheet.AutoFitRow(lFoundCell.Row)
        Loop
      Next
    End Sub

    ''' <summary>
    ''' Same search as AutoAdjustRowHeights, but the column of each found cell is autofitted instead
    ''' of its row.
    ''' </summary>
    Friend Sub AutoAdjustColumnWidths(ByVal pTagName As String)
      Dim lFoundCell As Cell = Nothing
      Dim lOptions As FindOptions = Nothing

      lOptions = New FindOptions
      lOptions.CaseSensitive = True
      lOptions.ConvertNumericData = False
      lOptions.LookAtType = LookAtType.EntireContent
      lOptions.LookInType = LookInType.Values
      lOptions.RegexKey = False

      For Each lSheet As Worksheet In Me.Workbook.Worksheets
        Do
          lFoundCell = lSheet.Cells.Find(pTagName, Nothing, lOptions)
          If lFoundCell Is Nothing Then Exit Do
          lFoundCell.Value = Nothing
          lSheet.AutoFitColumn(lFoundCell.Column)
        Loop
      Next
    End Sub

#End Region

#Region "Dispose"

    ''' <summary>
    ''' Both this protected Dispose and the IDisposable implementation end in Close, so a Using
    ''' block disposes the wrapped workbook.
    ''' </summary>
    Protected Sub Dispose()
      Me.Close()
    End Sub

    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
      Me.Dispose()
    End Sub

#End Region

  End Class

End Namespace
