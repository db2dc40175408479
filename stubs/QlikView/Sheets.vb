' Part of the stand-in for the QlikView desktop program (see Application.vb): sheets and sheet
' objects of the open document (see Document.vb for the file), their properties, and their
' exports: delimited text, XLSX (written by ClosedXML) and bitmaps (drawn with System.Drawing).
' A straight or pivot table or chart has one row per combination of its dimensions' values in
' the possible rows, with each enabled expression worked out on that combination's rows.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports ClosedXML.Excel
Imports Newtonsoft.Json.Linq

Namespace QlikView.StandIn

  Public Class QvSheet
    Inherits ComObject

    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"Sheet"}
    Friend ReadOnly Document As DocumentObject
    Friend ReadOnly Json As JObject
    Friend ReadOnly Objects As List(Of QvSheetObject)

    Friend Sub New(pDocument As DocumentObject, pJson As JObject)
      Document = pDocument
      Json = pJson
      Objects = If(TryCast(pJson("objects"), JArray), New JArray()).Cast(Of JObject).Select(Function(pObject) New QvSheetObject(Me, pObject)).ToList()
    End Sub

    Friend ReadOnly Property Id As String
      Get
        Return CStr(Json("id"))
      End Get
    End Property

    Friend ReadOnly Property Name As String
      Get
        Return If(CStr(Json("name")), Id)
      End Get
    End Property

    Public Function GetProperties() As SheetProperties
      Return New SheetProperties With {.SheetId = Id, .Name = Name}
    End Function

    Public Sub Activate()
      Document.CurrentSheet = Me
    End Sub

    Public Sub Remove()
      Document.Sheets.Remove(Me)
      If Document.CurrentSheet Is Me Then Document.CurrentSheet = Document.Sheets.FirstOrDefault()
    End Sub

    Public Function NoOfSheetObjects() As Integer
      Return Objects.Count
    End Function

    Public Function SheetObjects(pNameOrNumber As String) As QvSheetObject
      Dim lIndex As Integer
      If Integer.TryParse(pNameOrNumber, lIndex) Then Return If(lIndex >= 0 AndAlso lIndex < Objects.Count, Objects(lIndex), Nothing)
      Return Objects.FirstOrDefault(Function(pObject) pObject.Id = pNameOrNumber)
    End Function

    Public Function GetSheetObjects() As Object
      Return Objects.Cast(Of Object).ToArray()
    End Function

    ''' <summary>The sheet's name, then each object's caption and contents, one below the other.</summary>
    Public Function ExportBitmapToFileEx(pFileName As String, pWidth As Integer, pHeight As Integer, pZoom As Integer) As Boolean
      Return Drawing.Save(pFileName, pWidth, pHeight, pZoom, Sub(pGraphics, pBounds)
                                                                Dim lTop As Single = Drawing.DrawTitle(pGraphics, pBounds, Name)
                                                                Dim lHeight As Single = (pBounds.Bottom - lTop) / Math.Max(1, Objects.Count)
                                                                For Each lObject In Objects
                                                                  lObject.Draw(pGraphics, New RectangleF(pBounds.Left, lTop, pBounds.Width, lHeight))
                                                                  lTop += lHeight
                                                                Next
                                                              End Sub)
    End Function

  End Class

  Public Class QvSheetObject
    Inherits ComObject

    Private Shared ReadOnly TypeCodes As New Dictionary(Of String, Short)(StringComparer.OrdinalIgnoreCase) From {
      {"TableBox", 4}, {"Button", 5}, {"Text", 6}, {"PivotTable", 10}, {"StraightTable", 11}, {"BarChart", 12}, {"PieChart", 13},
      {"ScatterChart", 14}, {"LineChart", 15}, {"ComboChart", 16}, {"GridChart", 20}, {"RadarChart", 21}, {"GaugeChart", 22},
      {"BlockChart", 27}, {"FunnelChart", 28}, {"Container", 36}}

    Friend ReadOnly Sheet As QvSheet
    Friend ReadOnly Json As JObject
    Private ReadOnly TypeCode As Short
    Private GraphProperties As GraphProperties
    Private ReadOnly TableBoxProperties As New TableBoxProperties()
    Private ShownIndex As Integer

    Friend Sub New(pSheet As QvSheet, pJson As JObject)
      Sheet = pSheet
      Json = pJson
      If Not Short.TryParse(CStr(pJson("type")), TypeCode) Then TypeCode = TypeCodes(CStr(pJson("type")))
      GraphProperties = New GraphProperties(pJson)
    End Sub

    Protected Friend Overrides ReadOnly Property InterfaceNames As String()
      Get
        Select Case TypeCode
          Case 4 : Return {"SheetObject", "TableBox"}
          Case 5 : Return {"SheetObject", "Button"}
          Case 6 : Return {"SheetObject", "TextObject"}
          Case 10 : Return {"SheetObject", "PivotTableBox"}
          Case 11 : Return {"SheetObject", "StraightTableBox"}
          Case 36 : Return {"SheetObject", "Container"}
          Case Else : Return {"SheetObject", "Graph"}
        End Select
      End Get
    End Property

    Friend ReadOnly Property Id As String
      Get
        Return CStr(Json("id"))
      End Get
    End Property

    Private ReadOnly Property Document As DocumentObject
      Get
        Return Sheet.Document
      End Get
    End Property

    Public Function GetObjectId() As String
      Return Id
    End Function

    Public Function GetObjectType() As Short
      Return TypeCode
    End Function

    Public Function GetCaption() As Caption
      Return New Caption With {.Name = New StringExpression With {.v = If(CStr(Json("caption")), String.Empty)}}
    End Function

    Public Function GetSheet() As QvSheet
      Return Sheet
    End Function

    Public Function GetDoc() As DocumentObject
      Return Document
    End Function

    Public Sub Restore()
    End Sub

    Public Function GetProperties() As Object
      Select Case TypeCode
        Case 4 : Return TableBoxProperties
        Case 36 : Return New ContainerProperties With {.ContainedObjects = New ComList({"IArrayOfContainerItemDef"}, If(Json("objects"), New JArray()).Values(Of String)().Select(Function(pId) New ContainerItem With {.ObjectId = pId}))}
        Case Else : Return GraphProperties
      End Select
    End Function

    Public Sub SetProperties(pProperties As GraphProperties)
      GraphProperties = pProperties
    End Sub

    Public Sub ShowSingleObject(pIndex As Integer)
      ShownIndex = pIndex
    End Sub

    ''' <summary>A button selects as its "select" entry says, after clearing the unlocked fields.</summary>
    Public Sub Press()
      Document.ClearAll(False, Nothing)
      Document.ApplySelections(TryCast(Json("select"), JObject))
    End Sub

#Region "Contents"

    ''' <summary>The header row, then the data rows.</summary>
    Friend Function GetTable() As List(Of Object())
      Dim lTable As New List(Of Object())
      Select Case TypeCode
        Case 4
          Dim lFields As List(Of String) = If(Json("fields"), New JArray()).Values(Of String)().ToList()
          lTable.Add(lFields.Cast(Of Object).ToArray())
          For Each lGroup In GroupRows(lFields)
            lTable.Add(lGroup.Key)
          Next
        Case 5, 6, 36
          lTable.Add({If(CStr(Json("text")), CStr(Json("caption")))})
        Case Else
          Dim lDimensions As List(Of String) = GraphProperties.DimensionItems.Select(Function(pDimension) pDimension.Field).ToList()
          Dim lExpressions As List(Of ExpressionItem) = GraphProperties.ExpressionItems.Where(Function(pExpression) pExpression.IsEnabled(Document)).ToList()
          lTable.Add(lDimensions.Cast(Of Object).Concat(lExpressions.Select(Function(pExpression) GetLabel(pExpression))).ToArray())
          For Each lGroup In GroupRows(lDimensions)
            lTable.Add(lGroup.Key.Concat(lExpressions.Select(Function(pExpression) Document.Aggregate(pExpression.Function, pExpression.Field, lGroup.Value))).ToArray())
          Next
          If lExpressions.Any(Function(pExpression) pExpression.UsePartialSum) AndAlso lDimensions.Count > 0 Then
            Dim lTotals As Object() = lDimensions.Select(Function(pDimension, pIndex) If(pIndex = 0, CObj("Total"), Nothing)).Concat(lExpressions.Select(Function(pExpression) Document.Aggregate(pExpression.Function, pExpression.Field, Document.GetRows()))).ToArray()
            lTable.Insert(If(GraphProperties.TableProperties.TableTotalPosition = 0, 1, lTable.Count), lTotals)
          End If
      End Select
      Return lTable
    End Function

    Private Function GetLabel(pExpression As ExpressionItem) As Object
      Dim lLabel As String = pExpression.Label.v
      Return If(lLabel.Trim().StartsWith("="), Document.Evaluate(lLabel), lLabel)
    End Function

    Private Function GroupRows(pFields As List(Of String)) As List(Of KeyValuePair(Of Object(), List(Of Object())))
      Dim lIndexes As List(Of Integer) = pFields.Select(Function(pField) Document.FieldIndex(pField)).ToList()
      If lIndexes.Contains(-1) Then Throw New COMException($"The object '{Id}' uses a field that the document does not hold.")
      Dim lGroups As New List(Of KeyValuePair(Of Object(), List(Of Object())))
      For Each lRow In Document.GetRows()
        Dim lKey As Object() = lIndexes.Select(Function(pIndex) lRow(pIndex)).ToArray()
        Dim lGroup = lGroups.FirstOrDefault(Function(pGroup) pGroup.Key.SequenceEqual(lKey))
        If lGroup.Key Is Nothing Then
          lGroup = New KeyValuePair(Of Object(), List(Of Object()))(lKey, New List(Of Object()))
          lGroups.Add(lGroup)
        End If
        lGroup.Value.Add(lRow)
      Next
      Return lGroups
    End Function

    Private Function GetExportedTable() As List(Of Object())
      Dim lTable As List(Of Object()) = GetTable()
      If (TypeCode = 10 OrElse TypeCode = 11) AndAlso GraphProperties.TableProperties.SuppressHeader Then lTable.RemoveAt(0)
      Return lTable
    End Function

#End Region

#Region "Exports"

    Public Sub Export(pFileName As String, pSeparator As String, pCodePage As Integer, pAppend As Boolean)
      Dim lLines As IEnumerable(Of String) = GetExportedTable().Select(Function(pRow) String.Join(pSeparator, pRow.Select(Function(pValue) Quote(FieldValue.FromValue(pValue).Text, pSeparator))))
      If pAppend Then File.AppendAllLines(pFileName, lLines) Else File.WriteAllLines(pFileName, lLines)
    End Sub

    Private Shared Function Quote(pText As String, pSeparator As String) As String
      If pText.Contains(pSeparator) OrElse pText.Contains("""") OrElse pText.Contains(vbCr) OrElse pText.Contains(vbLf) Then Return """" & pText.Replace("""", """""") & """"
      Return pText
    End Function

    Public Sub ExportXlsx(pPath As String)
      Using lWorkbook As New XLWorkbook()
        Dim lWorksheet As IXLWorksheet = lWorkbook.AddWorksheet("Sheet1")
        Dim lTable As List(Of Object()) = GetExportedTable()
        For lRow = 0 To lTable.Count - 1
          For lColumn = 0 To lTable(lRow).Length - 1
            Dim lValue As Object = lTable(lRow)(lColumn)
            If TypeOf lValue Is Double Then
              lWorksheet.Cell(lRow + 1, lColumn + 1).Value = CDbl(lValue)
            ElseIf lValue IsNot Nothing Then
              lWorksheet.Cell(lRow + 1, lColumn + 1).Value = CStr(lValue)
            End If
          Next
        Next
        Using lStream As New FileStream(pPath, FileMode.Create)
          lWorkbook.SaveAs(lStream)
        End Using
      End Using
    End Sub

    Public Sub ExportBiff(pPath As String)
      Throw New NotSupportedException("The QlikView stand-in exports XLSX, not BIFF.")
    End Sub

    ''' <summary>ExpressionPosition is the slot of the expressions among the dimensions.</summary>
    Public Sub WriteXmlPropertiesFile(pFileName As String)
      Dim lDocument As New XDocument(New XElement("PivotTableProperties",
        New XElement("ExpressionPosition", GraphProperties.TableProperties.NumberOfLeftDimensions),
        New XElement("GraphProperties", New XElement("_ExpressionDatas", GraphProperties.ExpressionItems.Select(Function(pExpression) New XElement("ExpressionData", New XElement("Enable", pExpression.Enable.ToString().ToLowerInvariant())))))))
      lDocument.Save(pFileName)
    End Sub

    Public Function ExportBitmapToFileEx(pFileName As String, pWidth As Integer, pHeight As Integer, pZoom As Integer) As Boolean
      Return Drawing.Save(pFileName, pWidth, pHeight, pZoom, AddressOf Draw)
    End Function

    Friend Sub Draw(pGraphics As Graphics, pBounds As RectangleF)
      Dim lTop As Single = Drawing.DrawTitle(pGraphics, pBounds, If(CStr(Json("caption")), String.Empty))
      Dim lArea As New RectangleF(pBounds.Left, lTop, pBounds.Width, pBounds.Bottom - lTop)
      Dim lTable As List(Of Object()) = GetTable()
      If TypeCode >= 12 AndAlso TypeCode <> 36 AndAlso lTable(0).Length >= 2 Then
        Drawing.DrawBars(pGraphics, lArea, lTable.Skip(1).Select(Function(pRow) New KeyValuePair(Of String, Double)(FieldValue.FromValue(pRow(0)).Text, If(TypeOf pRow(pRow.Length - 1) Is Double, CDbl(pRow(pRow.Length - 1)), 0))).ToList())
      Else
        Drawing.DrawTable(pGraphics, lArea, lTable)
      End If
    End Sub

#End Region

  End Class

  Friend Module Drawing

    Private ReadOnly Font As New Font(FontFamily.GenericSansSerif, 9)

    Friend Function Save(pFileName As String, pWidth As Integer, pHeight As Integer, pZoom As Integer, pDraw As Action(Of Graphics, RectangleF)) As Boolean
      Dim lScale As Double = If(pZoom > 0, pZoom / 100, 1)
      Using lBitmap As New Bitmap(Math.Max(1, CInt(pWidth * lScale)), Math.Max(1, CInt(pHeight * lScale)))
        Using lGraphics As Graphics = Graphics.FromImage(lBitmap)
          lGraphics.Clear(Color.White)
          pDraw(lGraphics, New RectangleF(0, 0, lBitmap.Width, lBitmap.Height))
        End Using
        Using lStream As New FileStream(pFileName, FileMode.Create)
          lBitmap.Save(lStream, ImageFormat.Bmp)
        End Using
      End Using
      Return True
    End Function

    Friend Function DrawTitle(pGraphics As Graphics, pBounds As RectangleF, pTitle As String) As Single
      If pTitle = String.Empty Then Return pBounds.Top
      Dim lHeight As Single = Font.GetHeight(pGraphics) + 4
      pGraphics.FillRectangle(Brushes.LightSteelBlue, pBounds.Left, pBounds.Top, pBounds.Width, lHeight)
      pGraphics.DrawString(pTitle, Font, Brushes.Black, pBounds.Left + 2, pBounds.Top + 2)
      Return pBounds.Top + lHeight
    End Function

    Friend Sub DrawTable(pGraphics As Graphics, pBounds As RectangleF, pTable As List(Of Object()))
      Dim lRowHeight As Single = Font.GetHeight(pGraphics) + 4
      Dim lColumnWidth As Single = pBounds.Width / Math.Max(1, pTable.Max(Function(pRow) pRow.Length))
      For lRow = 0 To pTable.Count - 1
        Dim lTop As Single = pBounds.Top + lRow * lRowHeight
        If lTop + lRowHeight > pBounds.Bottom Then Exit For
        For lColumn = 0 To pTable(lRow).Length - 1
          Dim lCell As New RectangleF(pBounds.Left + lColumn * lColumnWidth, lTop, lColumnWidth, lRowHeight)
          pGraphics.DrawRectangle(Pens.Gray, lCell.X, lCell.Y, lCell.Width, lCell.Height)
          pGraphics.DrawString(FieldValue.FromValue(pTable(lRow)(lColumn)).Text, Font, If(lRow = 0, Brushes.Navy, Brushes.Black), lCell)
        Next
      Next
    End Sub

    Friend Sub DrawBars(pGraphics As Graphics, pBounds As RectangleF, pValues As List(Of KeyValuePair(Of String, Double)))
      If pValues.Count = 0 Then Return
      Dim lLabelHeight As Single = Font.GetHeight(pGraphics) + 4
      Dim lMaximum As Double = Math.Max(pValues.Max(Function(pValue) Math.Abs(pValue.Value)), Double.Epsilon)
      Dim lWidth As Single = pBounds.Width / pValues.Count
      For lIndex = 0 To pValues.Count - 1
        Dim lHeight As Single = CSng((pBounds.Height - lLabelHeight) * Math.Abs(pValues(lIndex).Value) / lMaximum)
        pGraphics.FillRectangle(Brushes.SteelBlue, pBounds.Left + lIndex * lWidth + lWidth * 0.15F, pBounds.Bottom - lLabelHeight - lHeight, lWidth * 0.7F, lHeight)
        pGraphics.DrawString(pValues(lIndex).Key, Font, Brushes.Black, New RectangleF(pBounds.Left + lIndex * lWidth, pBounds.Bottom - lLabelHeight, lWidth, lLabelHeight))
      Next
    End Sub

  End Module

#Region "Properties"

  Public Class SheetProperties
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"ISheetProperties"}
    Public Property SheetId As String
    Public Property Name As String
  End Class

  Public Class Caption
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"ICaption"}
    Public Property Name As StringExpression
  End Class

  Public Class StringExpression
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IStringExpr", "IStringValue"}
    Public Property v As String = String.Empty
  End Class

  Public Class TableBoxProperties
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"ITableBoxProperties", "ITableBoxLayout"}

    Public ReadOnly Property Layout As TableBoxProperties
      Get
        Return Me
      End Get
    End Property

    Public Property MultiLine As Short
    Public Property HeaderMultiLine As Short
  End Class

  Public Class ContainerProperties
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IContainerProperties"}
    Public Property ContainedObjects As ComList
  End Class

  Public Class ContainerItem
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IContainerItemDef", "IContainerItemObjectDef"}
    Public Property ObjectId As String

    Public ReadOnly Property Def As ContainerItem
      Get
        Return Me
      End Get
    End Property
  End Class

  Public Class TableProperties
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"ITableProperties"}
    Public Property MultiLine As Short
    Public Property HeaderMultiLine As Short
    Public Property TableTotalPosition As Integer
    Public Property NumberOfLeftDimensions As Short
    Public Property PivotAlwaysFullyExpanded As Boolean
    Public Property Horizontal As Boolean
    Public Property PivotTableTotalPosition As Short
    Public Property SuppressHeader As Boolean
  End Class

  Public Class GraphProperties
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IGraphProperties"}
    Friend ReadOnly DimensionItems As List(Of DimensionItem)
    Friend ReadOnly ExpressionItems As List(Of ExpressionItem)

    Friend Sub New(pJson As JObject)
      DimensionItems = If(pJson("dimensions"), New JArray()).Values(Of String)().Select(Function(pField) New DimensionItem With {.Field = pField}).ToList()
      ExpressionItems = If(pJson("expressions"), New JArray()).Cast(Of JObject).Select(Function(pExpression) New ExpressionItem(pExpression)).ToList()
      TableProperties = New TableProperties With {.NumberOfLeftDimensions = CShort(DimensionItems.Count)}
    End Sub

    Public ReadOnly Property TableProperties As TableProperties

    Public ReadOnly Property Dimensions As ComList
      Get
        Return New ComList({"IArrayOfChartDimensionDataDef"}, DimensionItems)
      End Get
    End Property

    Public ReadOnly Property Expressions As ComList
      Get
        Return New ComList({"IArrayOfArrayOfExpressionData"}, ExpressionItems.Select(Function(pExpression) New ComList({"IArrayOfExpressionData"}, {pExpression})))
      End Get
    End Property
  End Class

  Public Class Condition
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"ICondExDef"}
    ''' <summary>0 never, 1 always, 2 when Expression is not 0.</summary>
    Public Property Type As Integer = 1
    Public Property Expression As String = String.Empty

    Friend Function IsFulfilled(pDocument As DocumentObject) As Boolean
      If Type = 0 Then Return False
      If Type <> 2 OrElse String.IsNullOrWhiteSpace(Expression) Then Return True
      Dim lValue As Object = pDocument.EvaluateValue(Expression)
      Return Not (TypeOf lValue Is Double AndAlso CDbl(lValue) = 0)
    End Function
  End Class

  Public Class DimensionItem
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IChartDimensionDataDef"}
    Friend Field As String
    Public ReadOnly Property EnableCondition As New Condition()
    Public Property ShowPartialSums As Integer
  End Class

  ''' <summary>One expression, answering for its data, visual and condition parts alike.</summary>
  Public Class ExpressionItem
    Inherits ComObject
    Protected Friend Overrides ReadOnly Property InterfaceNames As String() = {"IMainExpressionData", "IExpressionData", "IExpressionDataDef", "IExpressionVisualDef", "IImageRepresentation"}
    Friend ReadOnly [Function] As String
    Friend ReadOnly Field As String

    Friend Sub New(pJson As JObject)
      [Function] = If(CStr(pJson("function")), "Sum")
      Field = CStr(pJson("field"))
      Label = New StringExpression With {.v = If(CStr(pJson("label")), $"{[Function]}({Field})")}
      Enable = If(pJson("enabled")?.Value(Of Boolean)(), True)
      UsePartialSum = If(pJson("totals")?.Value(Of Boolean)(), False)
    End Sub

    Friend Function IsEnabled(pDocument As DocumentObject) As Boolean
      Return Enable AndAlso EnableCondition.IsFulfilled(pDocument)
    End Function

    Public ReadOnly Property Data As ExpressionItem
      Get
        Return Me
      End Get
    End Property

    Public ReadOnly Property ExpressionData As ExpressionItem
      Get
        Return Me
      End Get
    End Property

    Public ReadOnly Property ExpressionVisual As ExpressionItem
      Get
        Return Me
      End Get
    End Property

    Public ReadOnly Property ImageRepresentation As ExpressionItem
      Get
        Return Me
      End Get
    End Property

    Public ReadOnly Property EnableCondition As New Condition()
    Public ReadOnly Property Label As StringExpression
    Public Property Enable As Boolean
    Public Property UsePartialSum As Boolean
    Public Property Presentation As Integer
  End Class

#End Region

End Namespace
