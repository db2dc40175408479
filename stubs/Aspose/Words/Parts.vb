' Stand-in for the paid word-processing library's Tables, Fields and Drawing namespaces
' (Aspose.Words.Tables, .Fields, .Drawing, .Drawing.Charts): only the members the server calls,
' as views on the document's Open XML elements (DocumentFormat.OpenXml).
' Charts: the series and axis settings the server writes are held on the chart object only; the
' chart part of the file is not rewritten by this replacement.
Imports System.Drawing
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports PIC = DocumentFormat.OpenXml.Drawing.Pictures

Namespace Aspose.Words.Tables

  Public Enum TableAlignment
    Left
    Center
    Right
  End Enum

  Public Enum AutoFitBehavior
    AutoFitToContents
    AutoFitToWindow
    FixedColumnWidths
  End Enum

  Public Enum CellMerge
    None
    First
    Previous
  End Enum

  Public Enum CellVerticalAlignment
    Top
    Center
    Bottom
  End Enum

  Public Class PreferredWidth
    Friend ReadOnly XmlType As W.TableWidthUnitValues
    Friend ReadOnly XmlWidth As String
    Private Sub New(pType As W.TableWidthUnitValues, pWidth As String)
      Me.XmlType = pType
      Me.XmlWidth = pWidth
    End Sub
    Public Shared ReadOnly Property Auto As PreferredWidth
      Get
        Return New PreferredWidth(W.TableWidthUnitValues.Auto, "0")
      End Get
    End Property
    Public Shared Function FromPercent(pPercent As Double) As PreferredWidth
      Return New PreferredWidth(W.TableWidthUnitValues.Pct, CInt(System.Math.Round(pPercent * 50)).ToString)
    End Function
    Public Shared Function FromPoints(pPoints As Double) As PreferredWidth
      Return New PreferredWidth(W.TableWidthUnitValues.Dxa, CInt(System.Math.Round(pPoints * 20)).ToString)
    End Function
    Friend Shared Function FromXml(pType As W.TableWidthUnitValues?, pWidth As String) As PreferredWidth
      If Not pType.HasValue Then Return Auto
      Return New PreferredWidth(pType.Value, If(pWidth, "0"))
    End Function
  End Class

  Public Class RowCollection
    Implements IEnumerable(Of Row)
    Private ReadOnly Table As Aspose.Words.Table
    Friend Sub New(pTable As Aspose.Words.Table)
      Me.Table = pTable
    End Sub
    Private Function Items() As List(Of Row)
      Return Me.Table.ChildList.OfType(Of Row).ToList
    End Function
    Public ReadOnly Property Count As Integer
      Get
        Return Me.Items.Count
      End Get
    End Property
    Default Public ReadOnly Property Item(pIndex As Integer) As Row
      Get
        Return Me.Items(pIndex)
      End Get
    End Property
    Public Function IndexOf(pRow As Row) As Integer
      Return Me.Items.IndexOf(pRow)
    End Function
    Public Sub Insert(pIndex As Integer, pRow As Row)
      Dim lItems As List(Of Row) = Me.Items
      If pIndex >= lItems.Count Then
        Me.Table.AppendChild(pRow)
      Else
        Me.Table.InsertBefore(pRow, lItems(pIndex))
      End If
    End Sub
    Public Sub Add(pRow As Row)
      Me.Table.AppendChild(pRow)
    End Sub
    Public Function ToArray() As Row()
      Return Me.Items.ToArray
    End Function
    Public Function GetEnumerator() As IEnumerator(Of Row) Implements IEnumerable(Of Row).GetEnumerator
      Return Me.Items.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Class CellCollection
    Implements IEnumerable(Of Cell)
    Private ReadOnly Row As Row
    Friend Sub New(pRow As Row)
      Me.Row = pRow
    End Sub
    Private Function Items() As List(Of Cell)
      Return Me.Row.ChildList.OfType(Of Cell).ToList
    End Function
    Public ReadOnly Property Count As Integer
      Get
        Return Me.Items.Count
      End Get
    End Property
    Default Public ReadOnly Property Item(pIndex As Integer) As Cell
      Get
        Return Me.Items(pIndex)
      End Get
    End Property
    Public Function ToArray() As Cell()
      Return Me.Items.ToArray
    End Function
    Public Function GetEnumerator() As IEnumerator(Of Cell) Implements IEnumerable(Of Cell).GetEnumerator
      Return Me.Items.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Class Row
    Inherits Aspose.Words.CompositeNode
    Friend Sub New(pDocument As Aspose.Words.Document, pElement As W.TableRow)
      Me.Doc = pDocument
      Me.El = pElement
    End Sub
    Public Overrides ReadOnly Property NodeType As Aspose.Words.NodeType
      Get
        Return Aspose.Words.NodeType.Row
      End Get
    End Property
    Public ReadOnly Property Cells As CellCollection
      Get
        Return New CellCollection(Me)
      End Get
    End Property
    Public ReadOnly Property FirstCell As Cell
      Get
        Return Me.Cells.FirstOrDefault
      End Get
    End Property
    Public ReadOnly Property RowFormat As RowFormat
      Get
        Return New RowFormat(Function()
                               Dim lRow As W.TableRow = CType(Me.El, W.TableRow)
                               If lRow.TableRowProperties Is Nothing Then lRow.TableRowProperties = New W.TableRowProperties
                               Return lRow.TableRowProperties
                             End Function)
      End Get
    End Property
  End Class

  Public Class Cell
    Inherits Aspose.Words.CompositeNode
    Friend Sub New(pDocument As Aspose.Words.Document, pElement As W.TableCell)
      Me.Doc = pDocument
      Me.El = pElement
    End Sub
    Public Overrides ReadOnly Property NodeType As Aspose.Words.NodeType
      Get
        Return Aspose.Words.NodeType.Cell
      End Get
    End Property
    Public ReadOnly Property CellFormat As CellFormat
      Get
        Return New CellFormat(Function()
                                Dim lCell As W.TableCell = CType(Me.El, W.TableCell)
                                If lCell.TableCellProperties Is Nothing Then lCell.PrependChild(New W.TableCellProperties)
                                Return lCell.TableCellProperties
                              End Function)
      End Get
    End Property
    Public ReadOnly Property Paragraphs As List(Of Aspose.Words.Paragraph)
      Get
        Return Me.ChildList.OfType(Of Aspose.Words.Paragraph).ToList
      End Get
    End Property
    ''' <summary>The first paragraph; a cell left empty gets one, as a cell must hold a paragraph.</summary>
    Public ReadOnly Property FirstParagraph As Aspose.Words.Paragraph
      Get
        Dim lParagraph As Aspose.Words.Paragraph = Me.Paragraphs.FirstOrDefault
        If lParagraph Is Nothing Then
          Me.El.AppendChild(New W.Paragraph)
          lParagraph = Me.Paragraphs.First
        End If
        Return lParagraph
      End Get
    End Property
    Public ReadOnly Property ParentRow As Row
      Get
        Return CType(Me.ParentNode, Row)
      End Get
    End Property
  End Class

  Public Class RowFormat
    Private ReadOnly Properties As Func(Of W.TableRowProperties)
    Friend Sub New(pProperties As Func(Of W.TableRowProperties))
      Me.Properties = pProperties
    End Sub
    Private Sub Replace(Of T As OpenXmlElement)(pValue As T)
      Dim lProperties As W.TableRowProperties = Me.Properties()
      For Each lOld As T In lProperties.Elements(Of T).ToList
        lOld.Remove()
      Next
      If pValue IsNot Nothing Then lProperties.AppendChild(pValue)
    End Sub
    Private Function HeightElement() As W.TableRowHeight
      Dim lHeight As W.TableRowHeight = Me.Properties().GetFirstChild(Of W.TableRowHeight)
      If lHeight Is Nothing Then lHeight = Me.Properties().AppendChild(New W.TableRowHeight)
      Return lHeight
    End Function
    Public Property Height As Double
      Get
        Return If(Me.Properties().GetFirstChild(Of W.TableRowHeight)?.Val?.Value, 0UI) / 20.0
      End Get
      Set(value As Double)
        Me.HeightElement.Val = CUInt(System.Math.Max(0, System.Math.Round(value * 20)))
      End Set
    End Property
    Public Property HeightRule As Aspose.Words.HeightRule
      Get
        Dim lRule As W.HeightRuleValues? = Me.Properties().GetFirstChild(Of W.TableRowHeight)?.HeightType?.Value
        If Not lRule.HasValue Then Return Aspose.Words.HeightRule.Auto
        If lRule.Value = W.HeightRuleValues.Exact Then Return Aspose.Words.HeightRule.Exactly
        If lRule.Value = W.HeightRuleValues.AtLeast Then Return Aspose.Words.HeightRule.AtLeast
        Return Aspose.Words.HeightRule.Auto
      End Get
      Set(value As Aspose.Words.HeightRule)
        If value = Aspose.Words.HeightRule.Auto Then
          Me.Replace(Of W.TableRowHeight)(Nothing)
        Else
          Me.HeightElement.HeightType = If(value = Aspose.Words.HeightRule.Exactly, W.HeightRuleValues.Exact, W.HeightRuleValues.AtLeast)
        End If
      End Set
    End Property
    Public Property HeadingFormat As Boolean
      Get
        Return Me.Properties().GetFirstChild(Of W.TableHeader) IsNot Nothing
      End Get
      Set(value As Boolean)
        Me.Replace(If(value, New W.TableHeader, Nothing))
      End Set
    End Property
    Public Property AllowBreakAcrossPages As Boolean
      Get
        Return Me.Properties().GetFirstChild(Of W.CantSplit) Is Nothing
      End Get
      Set(value As Boolean)
        Me.Replace(If(value, Nothing, New W.CantSplit))
      End Set
    End Property
  End Class

  Public Class Shading
    Private ReadOnly Properties As Func(Of W.TableCellProperties)
    Friend Sub New(pProperties As Func(Of W.TableCellProperties))
      Me.Properties = pProperties
    End Sub
    Private Function Element() As W.Shading
      Dim lProperties As W.TableCellProperties = Me.Properties()
      If lProperties.Shading Is Nothing Then lProperties.Shading = New W.Shading With {.Val = W.ShadingPatternValues.Clear, .Color = "auto", .Fill = "auto"}
      Return lProperties.Shading
    End Function
    Private Shared Function ToHex(pColor As Color) As String
      Return If(pColor.IsEmpty, "auto", String.Format("{0:X2}{1:X2}{2:X2}", pColor.R, pColor.G, pColor.B))
    End Function
    Private Shared Function FromHex(pValue As String) As Color
      If String.IsNullOrEmpty(pValue) OrElse pValue = "auto" Then Return Color.Empty
      Return ColorTranslator.FromHtml("#" & pValue)
    End Function
    ''' <summary>The colour behind the pattern (the fill).</summary>
    Public Property BackgroundPatternColor As Color
      Get
        Return FromHex(Me.Properties().Shading?.Fill?.Value)
      End Get
      Set(value As Color)
        Me.Element.Fill = ToHex(value)
      End Set
    End Property
    ''' <summary>The colour of the pattern's lines.</summary>
    Public Property ForegroundPatternColor As Color
      Get
        Return FromHex(Me.Properties().Shading?.Color?.Value)
      End Get
      Set(value As Color)
        Me.Element.Color = ToHex(value)
      End Set
    End Property
    Public Property Texture As Aspose.Words.TextureIndex
      Get
        Dim lValue As W.ShadingPatternValues? = Me.Properties().Shading?.Val?.Value
        If Not lValue.HasValue Then Return Aspose.Words.TextureIndex.TextureNone
        If lValue.Value = W.ShadingPatternValues.Solid Then Return Aspose.Words.TextureIndex.TextureSolid
        If lValue.Value = W.ShadingPatternValues.HorizontalStripe Then Return Aspose.Words.TextureIndex.TextureHorizontal
        If lValue.Value = W.ShadingPatternValues.VerticalStripe Then Return Aspose.Words.TextureIndex.TextureVertical
        If lValue.Value = W.ShadingPatternValues.DiagonalStripe Then Return Aspose.Words.TextureIndex.TextureDiagonalUp
        If lValue.Value = W.ShadingPatternValues.ReverseDiagonalStripe Then Return Aspose.Words.TextureIndex.TextureDiagonalDown
        Return Aspose.Words.TextureIndex.TextureNone
      End Get
      Set(value As Aspose.Words.TextureIndex)
        Dim lValue As W.ShadingPatternValues = W.ShadingPatternValues.Clear
        Select Case value
          Case Aspose.Words.TextureIndex.TextureSolid : lValue = W.ShadingPatternValues.Solid
          Case Aspose.Words.TextureIndex.TextureHorizontal : lValue = W.ShadingPatternValues.HorizontalStripe
          Case Aspose.Words.TextureIndex.TextureVertical : lValue = W.ShadingPatternValues.VerticalStripe
          Case Aspose.Words.TextureIndex.TextureDiagonalUp : lValue = W.ShadingPatternValues.DiagonalStripe
          Case Aspose.Words.TextureIndex.TextureDiagonalDown : lValue = W.ShadingPatternValues.ReverseDiagonalStripe
        End Select
        Me.Element.Val = lValue
      End Set
    End Property
    Public Sub ClearFormatting()
      Me.Properties().Shading = Nothing
    End Sub
  End Class

  Public Class Border
    Private ReadOnly Element As Func(Of W.BorderType)
    Friend Sub New(pElement As Func(Of W.BorderType))
      Me.Element = pElement
    End Sub
    Public Property LineStyle As Aspose.Words.LineStyle
      Get
        Dim lValue As W.BorderValues? = Me.Element().Val?.Value
        If Not lValue.HasValue OrElse lValue.Value = W.BorderValues.None OrElse lValue.Value = W.BorderValues.Nil Then Return Aspose.Words.LineStyle.None
        If lValue.Value = W.BorderValues.Double Then Return Aspose.Words.LineStyle.Double
        If lValue.Value = W.BorderValues.Dotted Then Return Aspose.Words.LineStyle.Dot
        If lValue.Value = W.BorderValues.Dashed OrElse lValue.Value = W.BorderValues.DashSmallGap Then Return Aspose.Words.LineStyle.DashSmallGap
        Return Aspose.Words.LineStyle.Single
      End Get
      Set(value As Aspose.Words.LineStyle)
        Dim lValue As W.BorderValues = W.BorderValues.Single
        Select Case value
          Case Aspose.Words.LineStyle.None : lValue = W.BorderValues.Nil
          Case Aspose.Words.LineStyle.Double : lValue = W.BorderValues.Double
          Case Aspose.Words.LineStyle.Dot : lValue = W.BorderValues.Dotted
          Case Aspose.Words.LineStyle.DashSmallGap : lValue = W.BorderValues.DashSmallGap
          Case Aspose.Words.LineStyle.Thick : lValue = W.BorderValues.Thick
        End Select
        Me.Element().Val = lValue
      End Set
    End Property
    ''' <summary>Line width in points.</summary>
    Public Property LineWidth As Double
      Get
        Return If(Me.Element().Size?.Value, 0UI) / 8.0
      End Get
      Set(value As Double)
        Me.Element().Size = CUInt(System.Math.Max(0, System.Math.Round(value * 8)))
      End Set
    End Property
    Public Property Color As Color
      Get
        Dim lValue As String = Me.Element().Color?.Value
        If String.IsNullOrEmpty(lValue) OrElse lValue = "auto" Then Return Color.Empty
        Return ColorTranslator.FromHtml("#" & lValue)
      End Get
      Set(value As Color)
        Me.Element().Color = If(value.IsEmpty, "auto", String.Format("{0:X2}{1:X2}{2:X2}", value.R, value.G, value.B))
      End Set
    End Property
  End Class

  Public Class BorderCollection
    Private ReadOnly Properties As Func(Of W.TableCellProperties)
    Friend Sub New(pProperties As Func(Of W.TableCellProperties))
      Me.Properties = pProperties
    End Sub
    Default Public ReadOnly Property Item(pType As Aspose.Words.BorderType) As Border
      Get
        Return New Border(Function()
                            Dim lProperties As W.TableCellProperties = Me.Properties()
                            If lProperties.TableCellBorders Is Nothing Then lProperties.TableCellBorders = New W.TableCellBorders
                            Dim lBorders As W.TableCellBorders = lProperties.TableCellBorders
                            Select Case pType
                              Case Aspose.Words.BorderType.Top
                                If lBorders.TopBorder Is Nothing Then lBorders.TopBorder = New W.TopBorder With {.Val = W.BorderValues.Nil}
                                Return lBorders.TopBorder
                              Case Aspose.Words.BorderType.Bottom
                                If lBorders.BottomBorder Is Nothing Then lBorders.BottomBorder = New W.BottomBorder With {.Val = W.BorderValues.Nil}
                                Return lBorders.BottomBorder
                              Case Aspose.Words.BorderType.Left
                                If lBorders.LeftBorder Is Nothing Then lBorders.LeftBorder = New W.LeftBorder With {.Val = W.BorderValues.Nil}
                                Return lBorders.LeftBorder
                              Case Else
                                If lBorders.RightBorder Is Nothing Then lBorders.RightBorder = New W.RightBorder With {.Val = W.BorderValues.Nil}
                                Return lBorders.RightBorder
                            End Select
                          End Function)
      End Get
    End Property
  End Class

  ''' <summary>Cell format over a cell properties element (a cell's or the builder's); sizes in points.</summary>
  Public Class CellFormat
    Private ReadOnly Properties As Func(Of W.TableCellProperties)
    Friend Sub New(pProperties As Func(Of W.TableCellProperties))
      Me.Properties = pProperties
    End Sub
    Public ReadOnly Property Shading As Shading
      Get
        Return New Shading(Me.Properties)
      End Get
    End Property
    Public ReadOnly Property Borders As BorderCollection
      Get
        Return New BorderCollection(Me.Properties)
      End Get
    End Property
    Public Property Width As Double
      Get
        Dim lWidth As W.TableCellWidth = Me.Properties().TableCellWidth
        If lWidth Is Nothing OrElse lWidth.Type Is Nothing OrElse lWidth.Type.Value <> W.TableWidthUnitValues.Dxa Then Return 0
        Return Double.Parse(lWidth.Width.Value, Globalization.CultureInfo.InvariantCulture) / 20.0
      End Get
      Set(value As Double)
        Me.Properties().TableCellWidth = New W.TableCellWidth With {.Type = W.TableWidthUnitValues.Dxa, .Width = CInt(System.Math.Round(value * 20)).ToString}
      End Set
    End Property
    Public Property PreferredWidth As PreferredWidth
      Get
        Dim lWidth As W.TableCellWidth = Me.Properties().TableCellWidth
        Return PreferredWidth.FromXml(lWidth?.Type?.Value, lWidth?.Width?.Value)
      End Get
      Set(value As PreferredWidth)
        Me.Properties().TableCellWidth = New W.TableCellWidth With {.Type = value.XmlType, .Width = value.XmlWidth}
      End Set
    End Property
    Public Property VerticalAlignment As CellVerticalAlignment
      Get
        Dim lValue As W.TableVerticalAlignmentValues? = Me.Properties().TableCellVerticalAlignment?.Val?.Value
        If lValue.HasValue AndAlso lValue.Value = W.TableVerticalAlignmentValues.Center Then Return CellVerticalAlignment.Center
        If lValue.HasValue AndAlso lValue.Value = W.TableVerticalAlignmentValues.Bottom Then Return CellVerticalAlignment.Bottom
        Return CellVerticalAlignment.Top
      End Get
      Set(value As CellVerticalAlignment)
        Me.Properties().TableCellVerticalAlignment = New W.TableCellVerticalAlignment With {.Val = If(value = CellVerticalAlignment.Center, W.TableVerticalAlignmentValues.Center, If(value = CellVerticalAlignment.Bottom, W.TableVerticalAlignmentValues.Bottom, W.TableVerticalAlignmentValues.Top))}
      End Set
    End Property
    Public Property HorizontalMerge As CellMerge
      Get
        Dim lMerge As W.HorizontalMerge = Me.Properties().HorizontalMerge
        If lMerge Is Nothing Then Return CellMerge.None
        Return If(lMerge.Val IsNot Nothing AndAlso lMerge.Val.Value = W.MergedCellValues.Restart, CellMerge.First, CellMerge.Previous)
      End Get
      Set(value As CellMerge)
        Me.Properties().HorizontalMerge = If(value = CellMerge.None, Nothing, New W.HorizontalMerge With {.Val = If(value = CellMerge.First, W.MergedCellValues.Restart, W.MergedCellValues.Continue)})
      End Set
    End Property
    Public Property VerticalMerge As CellMerge
      Get
        Dim lMerge As W.VerticalMerge = Me.Properties().VerticalMerge
        If lMerge Is Nothing Then Return CellMerge.None
        Return If(lMerge.Val IsNot Nothing AndAlso lMerge.Val.Value = W.MergedCellValues.Restart, CellMerge.First, CellMerge.Previous)
      End Get
      Set(value As CellMerge)
        Me.Properties().VerticalMerge = If(value = CellMerge.None, Nothing, New W.VerticalMerge With {.Val = If(value = CellMerge.First, W.MergedCellValues.Restart, W.MergedCellValues.Continue)})
      End Set
    End Property
    Public Property WrapText As Boolean
      Get
        Return Me.Properties().NoWrap Is Nothing
      End Get
      Set(value As Boolean)
        Me.Properties().NoWrap = If(value, Nothing, New W.NoWrap)
      End Set
    End Property
    Private Function Margin() As W.TableCellMargin
      If Me.Properties().TableCellMargin Is Nothing Then Me.Properties().TableCellMargin = New W.TableCellMargin
      Return Me.Properties().TableCellMargin
    End Function
    Private Shared Function Points(pWidth As W.TableWidthType) As Double
      Dim lValue As Double
      If pWidth Is Nothing OrElse Not Double.TryParse(pWidth.Width?.Value, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, lValue) Then Return 0
      Return lValue / 20.0
    End Function
    Private Shared Function Dxa(pPoints As Double) As String
      Return CInt(System.Math.Round(pPoints * 20)).ToString
    End Function
    Public Property TopPadding As Double
      Get
        Return Points(Me.Margin.TopMargin)
      End Get
      Set(value As Double)
        Me.Margin.TopMargin = New W.TopMargin With {.Type = W.TableWidthUnitValues.Dxa, .Width = Dxa(value)}
      End Set
    End Property
    Public Property BottomPadding As Double
      Get
        Return Points(Me.Margin.BottomMargin)
      End Get
      Set(value As Double)
        Me.Margin.BottomMargin = New W.BottomMargin With {.Type = W.TableWidthUnitValues.Dxa, .Width = Dxa(value)}
      End Set
    End Property
    Public Property LeftPadding As Double
      Get
        Return Points(Me.Margin.LeftMargin)
      End Get
      Set(value As Double)
        Me.Margin.LeftMargin = New W.LeftMargin With {.Type = W.TableWidthUnitValues.Dxa, .Width = Dxa(value)}
      End Set
    End Property
    Public Property RightPadding As Double
      Get
        Return Points(Me.Margin.RightMargin)
      End Get
      Set(value As Double)
        Me.Margin.RightMargin = New W.RightMargin With {.Type = W.TableWidthUnitValues.Dxa, .Width = Dxa(value)}
      End Set
    End Property
  End Class

End Namespace

Namespace Aspose.Words.Fields

  Public Enum FieldType
    FieldNone
    FieldHyperlink
    FieldMergeField
    FieldPage
    FieldNumPages
    FieldDate
    FieldTime
    FieldRef
    FieldToc
    FieldIf
    FieldUnknown
  End Enum

  Public MustInherit Class FieldChar
    Inherits Aspose.Words.Inline
    Friend Sub New(pDocument As Aspose.Words.Document, pRun As W.Run)
      Me.Doc = pDocument
      Me.El = pRun
    End Sub
    ''' <summary>The field this character belongs to.</summary>
    Public Function GetField() As Field
      Dim lStart As FieldStart = TryCast(Me, FieldStart)
      If lStart Is Nothing Then
        ' Walk back to the start this separator or end closes.
        Dim lDepth As Integer = 0
        Dim lCurrent As Aspose.Words.Node = Me
        Dim lAll As List(Of Aspose.Words.Node) = Me.Doc.GetChildNodes(Aspose.Words.NodeType.Any, True).Where(Function(n) TypeOf n Is FieldChar).ToList
        For lIndex As Integer = lAll.IndexOf(Me) - 1 To 0 Step -1
          If TypeOf lAll(lIndex) Is FieldEnd Then lDepth += 1
          If TypeOf lAll(lIndex) Is FieldStart Then
            If lDepth = 0 Then lStart = CType(lAll(lIndex), FieldStart) : Exit For
            lDepth -= 1
          End If
        Next
        If lStart Is Nothing Then Return Nothing
      End If
      Return Field.Create(lStart)
    End Function
    Public ReadOnly Property FieldType As FieldType
      Get
        Dim lField As Field = Me.GetField
        Return If(lField Is Nothing, FieldType.FieldNone, lField.Type)
      End Get
    End Property
  End Class

  Public Class FieldStart
    Inherits FieldChar
    Friend Sub New(pDocument As Aspose.Words.Document, pRun As W.Run)
      MyBase.New(pDocument, pRun)
    End Sub
    Public Overrides ReadOnly Property NodeType As Aspose.Words.NodeType
      Get
        Return Aspose.Words.NodeType.FieldStart
      End Get
    End Property
  End Class

  Public Class FieldSeparator
    Inherits FieldChar
    Friend Sub New(pDocument As Aspose.Words.Document, pRun As W.Run)
      MyBase.New(pDocument, pRun)
    End Sub
    Public Overrides ReadOnly Property NodeType As Aspose.Words.NodeType
      Get
        Return Aspose.Words.NodeType.FieldSeparator
      End Get
    End Property
  End Class

  Public Class FieldEnd
    Inherits FieldChar
    Friend Sub New(pDocument As Aspose.Words.Document, pRun As W.Run)
      MyBase.New(pDocument, pRun)
    End Sub
    Public Overrides ReadOnly Property NodeType As Aspose.Words.NodeType
      Get
        Return Aspose.Words.NodeType.FieldEnd
      End Get
    End Property
  End Class

  ''' <summary>A field: the runs from its start to its end, code before the separator, result after it.</summary>
  Public Class Field
    Public ReadOnly Property Start As FieldStart
    Public Property Separator As FieldSeparator
    Public Property [End] As FieldEnd
    Friend ReadOnly CodeRuns As New List(Of Aspose.Words.Run)
    Friend ReadOnly ResultRuns As New List(Of Aspose.Words.Run)
    Friend ReadOnly AllNodes As New List(Of Aspose.Words.Node)

    Protected Sub New(pStart As FieldStart)
      Me.Start = pStart
    End Sub

    Friend Shared Function Create(pStart As FieldStart) As Field
      Dim lProbe As New Field(pStart)
      lProbe.Collect()
      Dim lField As Field = If(lProbe.Type = FieldType.FieldHyperlink, New FieldHyperlink(pStart), New Field(pStart))
      lField.Collect()
      Return lField
    End Function

    ''' <summary>Collects the field's nodes in document order, nested fields counted in.</summary>
    Private Sub Collect()
      Dim lAll As List(Of Aspose.Words.Node) = Me.Start.Document.GetChildNodes(Aspose.Words.NodeType.Any, True).Where(Function(n) Not TypeOf n Is Aspose.Words.CompositeNode).ToList
      Dim lDepth As Integer = 0
      Dim lInResult As Boolean = False
      For lIndex As Integer = lAll.IndexOf(Me.Start) To lAll.Count - 1
        Dim lNode As Aspose.Words.Node = lAll(lIndex)
        Me.AllNodes.Add(lNode)
        If TypeOf lNode Is FieldStart Then
          lDepth += 1
        ElseIf TypeOf lNode Is FieldEnd Then
          lDepth -= 1
          If lDepth = 0 Then Me.End = CType(lNode, FieldEnd) : Exit For
        ElseIf TypeOf lNode Is FieldSeparator AndAlso lDepth = 1 Then
          Me.Separator = CType(lNode, FieldSeparator)
          lInResult = True
        ElseIf TypeOf lNode Is Aspose.Words.Run AndAlso lDepth = 1 Then
          If lInResult Then Me.ResultRuns.Add(CType(lNode, Aspose.Words.Run)) Else Me.CodeRuns.Add(CType(lNode, Aspose.Words.Run))
        End If
      Next
    End Sub

    Public ReadOnly Property FieldCode As String
      Get
        Return String.Concat(Me.CodeRuns.Select(Function(r) r.Text)).Trim
      End Get
    End Property

    Public ReadOnly Property Type As FieldType
      Get
        Dim lName As String = Me.FieldCode.Split(" "c).FirstOrDefault
        Select Case If(lName, String.Empty).ToUpperInvariant
          Case "HYPERLINK" : Return FieldType.FieldHyperlink
          Case "MERGEFIELD" : Return FieldType.FieldMergeField
          Case "PAGE" : Return FieldType.FieldPage
          Case "NUMPAGES" : Return FieldType.FieldNumPages
          Case "DATE" : Return FieldType.FieldDate
          Case "TIME" : Return FieldType.FieldTime
          Case "REF" : Return FieldType.FieldRef
          Case "TOC" : Return FieldType.FieldToc
          Case "IF" : Return FieldType.FieldIf
          Case Else : Return FieldType.FieldUnknown
        End Select
      End Get
    End Property

    ''' <summary>The shown text; setting it leaves one result run (in the first result run's format).</summary>
    Public Property Result As String
      Get
        Return String.Concat(Me.ResultRuns.Select(Function(r) r.Text))
      End Get
      Set(value As String)
        If Me.ResultRuns.Count = 0 Then
          Dim lRun As New Aspose.Words.Run(Me.Start.Document, value)
          Me.End.ParentNode.InsertBefore(lRun, Me.End)
          Me.ResultRuns.Add(lRun)
          Return
        End If
        Me.ResultRuns(0).Text = value
        For Each lRun As Aspose.Words.Run In Me.ResultRuns.Skip(1).ToList
          lRun.Remove()
          Me.ResultRuns.Remove(lRun)
        Next
      End Set
    End Property

    Public ReadOnly Property DisplayResult As String
      Get
        Return Me.Result
      End Get
    End Property

    ''' <summary>Removes the whole field, code and result.</summary>
    Public Function Remove() As Aspose.Words.Node
      Dim lAfter As Aspose.Words.Node = If(Me.End Is Nothing, Nothing, Me.End.NextSibling)
      For Each lNode As Aspose.Words.Node In Me.AllNodes
        lNode.Remove()
      Next
      Return lAfter
    End Function

    Friend Sub SetCode(pCode As String)
      If Me.CodeRuns.Count = 0 Then Return
      Me.CodeRuns(0).Text = " " & pCode & " "
      For Each lRun As Aspose.Words.Run In Me.CodeRuns.Skip(1).ToList
        lRun.Remove()
        Me.CodeRuns.Remove(lRun)
      Next
    End Sub
  End Class

  Public Class FieldHyperlink
    Inherits Field
    Friend Sub New(pStart As FieldStart)
      MyBase.New(pStart)
    End Sub
    ''' <summary>The link target: the first quoted argument of the code.</summary>
    Public Property Address As String
      Get
        Dim lMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(Me.FieldCode, "HYPERLINK\s+(?:\\l\s+)?""([^""]*)""", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If lMatch.Success Then Return lMatch.Groups(1).Value
        Dim lParts As String() = Me.FieldCode.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Return If(lParts.Length > 1, lParts(1), String.Empty)
      End Get
      Set(value As String)
        Me.SetCode("HYPERLINK """ & value & """")
      End Set
    End Property
  End Class

  ''' <summary>Builds hyperlink fields and turns the file's hyperlink elements into such fields on load.</summary>
  Friend Class FieldBuilder

    Friend Shared Function HyperlinkRuns(pText As String, pTarget As String, pIsBookmark As Boolean, pFont As W.RunProperties) As List(Of W.Run)
      Dim lProperties As Func(Of W.RunProperties) = Function() If(pFont IsNot Nothing AndAlso pFont.HasChildren, CType(pFont.CloneNode(True), W.RunProperties), Nothing)
      Dim lResult As New W.Run
      lResult.RunProperties = lProperties()
      Aspose.Words.Tree.SetRunText(lResult, pText)
      Return New List(Of W.Run) From {
        New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Begin}),
        New W.Run(New W.FieldCode(" HYPERLINK " & If(pIsBookmark, "\l ", "") & """" & pTarget & """ ") With {.Space = SpaceProcessingModeValues.Preserve}),
        New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Separate}),
        lResult,
        New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.End})}
    End Function

    Friend Shared Sub NormalizeHyperlinks(pDocument As Aspose.Words.Document)
      Dim lMain As MainDocumentPart = pDocument.Package.MainDocumentPart
      For Each lLink As W.Hyperlink In lMain.Document.Descendants(Of W.Hyperlink).ToList
        Dim lTarget As String = Nothing
        Dim lIsBookmark As Boolean = False
        If lLink.Id?.Value IsNot Nothing Then
          Dim lRelation As HyperlinkRelationship = lMain.HyperlinkRelationships.FirstOrDefault(Function(h) h.Id = lLink.Id.Value)
          If lRelation IsNot Nothing Then lTarget = lRelation.Uri.OriginalString
        ElseIf lLink.Anchor?.Value IsNot Nothing Then
          lTarget = lLink.Anchor.Value
          lIsBookmark = True
        End If
        If lTarget Is Nothing Then Continue For
        Dim lCode As String = " HYPERLINK " & If(lIsBookmark, "\l ", "") & """" & lTarget & """ "
        lLink.InsertBeforeSelf(New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Begin}))
        lLink.InsertBeforeSelf(New W.Run(New W.FieldCode(lCode) With {.Space = SpaceProcessingModeValues.Preserve}))
        lLink.InsertBeforeSelf(New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.Separate}))
        For Each lChild As OpenXmlElement In lLink.ChildElements.ToList
          lChild.Remove()
          lLink.InsertBeforeSelf(lChild)
        Next
        lLink.InsertBeforeSelf(New W.Run(New W.FieldChar With {.FieldCharType = W.FieldCharValues.End}))
        lLink.Remove()
      Next
    End Sub

  End Class

End Namespace

Namespace Aspose.Words.Drawing

  Public Enum RelativeHorizontalPosition
    Margin
    Page
    Column
    Character
    LeftMargin
  End Enum

  Public Enum RelativeVerticalPosition
    Margin
    Page
    Paragraph
    Line
    TopMargin
  End Enum

  Public Enum WrapType
    None
    Inline
    TopBottom
    Square
    Tight
    Through
  End Enum

  ''' <summary>The picture of a shape: the image part its blip refers to.</summary>
  Public Class ImageData
    Private ReadOnly Shape As Shape
    Friend Sub New(pShape As Shape)
      Me.Shape = pShape
    End Sub
    Private Function Blip() As A.Blip
      Return Me.Shape.El.Descendants(Of A.Blip).FirstOrDefault
    End Function
    Public ReadOnly Property ImageBytes As Byte()
      Get
        Dim lBlip As A.Blip = Me.Blip
        Return If(lBlip Is Nothing, Nothing, Me.Shape.Document.ImageBytes(lBlip.Embed?.Value))
      End Get
    End Property
    Public Function ToImage() As Image
      Return Image.FromStream(New MemoryStream(Me.ImageBytes))
    End Function
    ''' <summary>Replaces the picture with a new PNG image part.</summary>
    Public Sub SetImage(pImage As Image)
      Dim lBlip As A.Blip = Me.Blip
      If lBlip Is Nothing Then Return
      lBlip.Embed = Shape.AddImagePart(Me.Shape.Document, pImage)
    End Sub
    Public Property SourceFullName As String
  End Class

  Public Class Shape
    Inherits Aspose.Words.Inline
    Private _Chart As Aspose.Words.Drawing.Charts.Chart

    Friend Sub New(pDocument As Aspose.Words.Document, pRun As W.Run)
      Me.Doc = pDocument
      Me.El = pRun
    End Sub

    Public Overrides ReadOnly Property NodeType As Aspose.Words.NodeType
      Get
        Return Aspose.Words.NodeType.Shape
      End Get
    End Property

    Private Function Properties() As DW.DocProperties
      Return Me.El.Descendants(Of DW.DocProperties).FirstOrDefault
    End Function

    Private Function Extent() As DW.Extent
      Return Me.El.Descendants(Of DW.Extent).FirstOrDefault
    End Function

    ''' <summary>The alternative text (the drawing's description).</summary>
    Public Property AlternativeText As String
      Get
        Return If(Me.Properties()?.Description?.Value, String.Empty)
      End Get
      Set(value As String)
        Dim lProperties As DW.DocProperties = Me.Properties
        If lProperties IsNot Nothing Then lProperties.Description = value
      End Set
    End Property

    Public ReadOnly Property HasImage As Boolean
      Get
        Return Me.El.Descendants(Of A.Blip).Any
      End Get
    End Property

    Public ReadOnly Property IsImage As Boolean
      Get
        Return Me.HasImage AndAlso Not Me.HasChart
      End Get
    End Property

    Public ReadOnly Property HasChart As Boolean
      Get
        Return Me.El.Descendants(Of A.GraphicData).Any(Function(g) g.Uri?.Value = "http://schemas.openxmlformats.org/drawingml/2006/chart")
      End Get
    End Property

    Public ReadOnly Property Chart As Aspose.Words.Drawing.Charts.Chart
      Get
        If Not Me.HasChart Then Return Nothing
        If Me._Chart Is Nothing Then Me._Chart = New Aspose.Words.Drawing.Charts.Chart
        Return Me._Chart
      End Get
    End Property

    Public ReadOnly Property ImageData As ImageData
      Get
        Return New ImageData(Me)
      End Get
    End Property

    Public Property AspectRatioLocked As Boolean

    ''' <summary>Width in points.</summary>
    Public Property Width As Double
      Get
        Return If(Me.Extent()?.Cx?.Value, 0L) / 12700.0
      End Get
      Set(value As Double)
        Dim lEmu As Long = CLng(System.Math.Round(value * 12700))
        If Me.Extent() IsNot Nothing Then Me.Extent().Cx = lEmu
        For Each lExtents As A.Extents In Me.El.Descendants(Of A.Extents)
          lExtents.Cx = lEmu
        Next
      End Set
    End Property

    ''' <summary>Height in points.</summary>
    Public Property Height As Double
      Get
        Return If(Me.Extent()?.Cy?.Value, 0L) / 12700.0
      End Get
      Set(value As Double)
        Dim lEmu As Long = CLng(System.Math.Round(value * 12700))
        If Me.Extent() IsNot Nothing Then Me.Extent().Cy = lEmu
        For Each lExtents As A.Extents In Me.El.Descendants(Of A.Extents)
          lExtents.Cy = lEmu
        Next
      End Set
    End Property

    Friend Shared Function AddImagePart(pDocument As Aspose.Words.Document, pImage As Image) As String
      Dim lMain As MainDocumentPart = pDocument.Package.MainDocumentPart
      Dim lPart As ImagePart = lMain.AddImagePart(ImagePartType.Png)
      Using lStream As New MemoryStream
        pImage.Save(lStream, Imaging.ImageFormat.Png)
        lStream.Position = 0
        lPart.FeedData(lStream)
      End Using
      Return lMain.GetIdOfPart(lPart)
    End Function

    ''' <summary>A run holding an inline picture of the given size in points.</summary>
    Friend Shared Function NewPictureRun(pDocument As Aspose.Words.Document, pImage As Image, pWidth As Double, pHeight As Double) As W.Run
      Dim lId As String = AddImagePart(pDocument, pImage)
      Dim lCx As Long = CLng(System.Math.Round(pWidth * 12700))
      Dim lCy As Long = CLng(System.Math.Round(pHeight * 12700))
      Dim lNumber As UInteger = CUInt(pDocument.MainDocument.Descendants(Of DW.DocProperties).Count + 1)
      Dim lPicture As New PIC.Picture(
        New PIC.NonVisualPictureProperties(New PIC.NonVisualDrawingProperties With {.Id = 0UI, .Name = "Picture " & lNumber}, New PIC.NonVisualPictureDrawingProperties),
        New PIC.BlipFill(New A.Blip With {.Embed = lId}, New A.Stretch(New A.FillRectangle)),
        New PIC.ShapeProperties(New A.Transform2D(New A.Offset With {.X = 0L, .Y = 0L}, New A.Extents With {.Cx = lCx, .Cy = lCy}), New A.PresetGeometry(New A.AdjustValueList) With {.Preset = A.ShapeTypeValues.Rectangle}))
      Dim lInline As New DW.Inline(
        New DW.Extent With {.Cx = lCx, .Cy = lCy},
        New DW.EffectExtent With {.LeftEdge = 0L, .TopEdge = 0L, .RightEdge = 0L, .BottomEdge = 0L},
        New DW.DocProperties With {.Id = lNumber, .Name = "Picture " & lNumber, .Description = String.Empty},
        New DW.NonVisualGraphicFrameDrawingProperties(New A.GraphicFrameLocks With {.NoChangeAspect = True}),
        New A.Graphic(New A.GraphicData(lPicture) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"})) With {.DistanceFromTop = 0UI, .DistanceFromBottom = 0UI, .DistanceFromLeft = 0UI, .DistanceFromRight = 0UI}
      Return New W.Run(New W.Drawing(lInline))
    End Function
  End Class

End Namespace

Namespace Aspose.Words.Drawing.Charts

  Public Enum ChartAxisType
    Category
    Series
    Value
  End Enum

  Public Enum AxisCategoryType
    Automatic
    Category
    Time
  End Enum

  Public Class AxisBound
    Public ReadOnly Property Value As Double
    Public Sub New(pValue As Double)
      Me.Value = pValue
    End Sub
  End Class

  Public Class AxisScaling
    Public Property Minimum As AxisBound
    Public Property Maximum As AxisBound
  End Class

  Public Class ChartAxis
    Public Property Type As ChartAxisType
    Public Property CategoryType As AxisCategoryType = AxisCategoryType.Automatic
    Public ReadOnly Property Scaling As New AxisScaling
  End Class

  Public Class ChartTitle
    Public Property Text As String = String.Empty
  End Class

  Public Class ChartFill
    Public Property BackColor As Color
    Public Property Color As Color
    Public Property ForeColor As Color
    Public Property GradientAngle As Double
    Public Property Opacity As Double = 1
    Public Property Transparency As Double
    Public Property Visible As Boolean = True
    Public Property Pattern As Integer = -1
    Public Property PresetTexture As Integer = -1
    Public Property ImageBytes As Byte()
    Public Sub Patterned(pPattern As Integer)
      Me.Pattern = pPattern
    End Sub
    Public Sub PresetTextured(pTexture As Integer)
      Me.PresetTexture = pTexture
    End Sub
    Public Sub SetImage(pBytes As Byte())
      Me.ImageBytes = pBytes
    End Sub
  End Class

  Public Class ChartStroke
    Public Property BackColor As Color
    Public Property Color As Color
    Public Property Color2 As Color
    Public Property DashStyle As Integer
    Public Property EndArrowLength As Integer
    Public Property EndArrowType As Integer
    Public Property EndArrowWidth As Integer
    Public Property EndCap As Integer
    Public Property ForeColor As Color
    Public Property JoinStyle As Integer
    Public Property LineStyle As Integer
    Public Property [On] As Boolean = True
    Public Property Opacity As Double = 1
    Public Property StartArrowLength As Integer
    Public Property StartArrowType As Integer
    Public Property StartArrowWidth As Integer
    Public Property Transparency As Double
    Public Property Visible As Boolean = True
    Public Property Weight As Double
  End Class

  Public Class ChartFormat
    Public ReadOnly Property Fill As New ChartFill
    Public ReadOnly Property Stroke As New ChartStroke
  End Class

  Public Class ChartNumberFormat
    Public Property FormatCode As String = String.Empty
    Public Property IsLinkedToSource As Boolean
  End Class

  Public Class ChartMarker
    Public Property Size As Integer = 7
    Public Property Symbol As Integer
  End Class

  Public Class ChartDataLabel
    Public Property ShowValue As Boolean
  End Class

  Public Class ChartDataLabelCollection
    Implements IEnumerable(Of ChartDataLabel)
    Private ReadOnly Items As New List(Of ChartDataLabel)
    Public ReadOnly Property Format As New ChartFormat
    Public ReadOnly Property NumberFormat As New ChartNumberFormat
    Public Property Orientation As Integer
    Public Property Position As Integer
    Public Property Rotation As Integer
    Public Property ShowBubbleSize As Boolean
    Public Property ShowCategoryName As Boolean
    Public Property ShowDataLabelsRange As Boolean
    Public Property ShowLeaderLines As Boolean
    Public Property ShowLegendKey As Boolean
    Public Property ShowPercentage As Boolean
    Public Property ShowSeriesName As Boolean
    Public Property ShowValue As Boolean
    Public Sub Append(pLabel As ChartDataLabel)
      Me.Items.Add(pLabel)
    End Sub
    Public Function GetEnumerator() As IEnumerator(Of ChartDataLabel) Implements IEnumerable(Of ChartDataLabel).GetEnumerator
      Return Me.Items.ToList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  Public Class ChartSeries
    Public Property Name As String = String.Empty
    Friend Categories As Object()
    Friend Values As Double()
    Public Property Bubble3D As Boolean
    Public Property Explosion As Integer
    Public Property InvertIfNegative As Boolean
    Public Property Smooth As Boolean
    Public Property HasDataLabels As Boolean
    Public ReadOnly Property Marker As New ChartMarker
    Public ReadOnly Property Format As New ChartFormat
    Public ReadOnly Property DataLabels As New ChartDataLabelCollection
  End Class

  Public Class ChartSeriesCollection
    Implements IEnumerable(Of ChartSeries)
    Private ReadOnly Items As New List(Of ChartSeries)
    Public ReadOnly Property Count As Integer
      Get
        Return Me.Items.Count
      End Get
    End Property
    Default Public ReadOnly Property Item(pIndex As Integer) As ChartSeries
      Get
        Return Me.Items(pIndex)
      End Get
    End Property
    Public Sub Clear()
      Me.Items.Clear()
    End Sub
    Public Function Add(pName As String, pCategories As String(), pValues As Double()) As ChartSeries
      Return Me.AddSeries(pName, pCategories.Cast(Of Object).ToArray, pValues)
    End Function
    Public Function Add(pName As String, pCategories As Double(), pValues As Double()) As ChartSeries
      Return Me.AddSeries(pName, pCategories.Cast(Of Object).ToArray, pValues)
    End Function
    Public Function Add(pName As String, pCategories As Date(), pValues As Double()) As ChartSeries
      Return Me.AddSeries(pName, pCategories.Cast(Of Object).ToArray, pValues)
    End Function
    Private Function AddSeries(pName As String, pCategories As Object(), pValues As Double()) As ChartSeries
      Dim lSeries As New ChartSeries With {.Name = pName, .Categories = pCategories, .Values = pValues}
      Me.Items.Add(lSeries)
      Return lSeries
    End Function
    Public Function GetEnumerator() As IEnumerator(Of ChartSeries) Implements IEnumerable(Of ChartSeries).GetEnumerator
      Return Me.Items.ToList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
      Return Me.GetEnumerator
    End Function
  End Class

  ''' <summary>A chart's settings as the server sets them; held here, not written into the chart part.</summary>
  Public Class Chart
    Public ReadOnly Property Title As New ChartTitle
    Public ReadOnly Property AxisX As New ChartAxis With {.Type = ChartAxisType.Category}
    Public ReadOnly Property AxisY As New ChartAxis With {.Type = ChartAxisType.Value}
    Public ReadOnly Property AxisZ As ChartAxis
    Public ReadOnly Property Series As New ChartSeriesCollection
  End Class

End Namespace
