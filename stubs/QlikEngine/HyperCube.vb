' Stand-in for a Qlik Sense engine: hypercubes. A hypercube definition (qHyperCubeDef) is worked
' out on the rows the current selections leave possible: straight cubes (qMode "S") group the rows
' by their dimension values, sort them by qInterColumnSortOrder and the sort criteria, and compute
' the measures; pivot cubes (qMode "P") build the left and top header trees (with the pseudo
' dimension of the measures, totals of dimensions with qShowTotal, and expand/collapse state) and
' compute each data cell on the rows under both its headers. Pages cut rows and columns.
Namespace QlikEngine.StandIn

  ''' <summary>Expansion state of one pivot axis: a default and the node keys that differ from it.</summary>
  Public Class AxisExpansion
    Public Property DefaultExpanded As Boolean
    Public ReadOnly Property Exceptions As New HashSet(Of String)

    Public Function IsExpanded(pKey As String) As Boolean
      Return DefaultExpanded Xor Exceptions.Contains(pKey)
    End Function

    Public Sub SetExpanded(pKey As String, pExpanded As Boolean)
      If pExpanded = DefaultExpanded Then Exceptions.Remove(pKey) Else Exceptions.Add(pKey)
    End Sub

    Public Sub SetAll(pExpanded As Boolean)
      DefaultExpanded = pExpanded
      Exceptions.Clear()
    End Sub
  End Class

  Public Class PivotExpansion
    Public ReadOnly Property Left As New AxisExpansion
    Public ReadOnly Property Top As New AxisExpansion
  End Class

  Public Class HyperCube

    Private Class CubeDimension
      Public Definition As JObject
      Public Field As Integer = -1
      Public Calculation As Expression
      Public Title As String
      Public ReadOnly CalculatedValues As New List(Of Dual)
      Public ReadOnly CalculatedIndexes As New Dictionary(Of String, Integer)
    End Class

    Private Class CubeMeasure
      Public Definition As JObject
      Public Calculation As Expression
      Public Title As String
    End Class

    Private Class CubeRow
      Public Elements As Integer()
      Public Values As Dual()
      Public ReadOnly Rows As New List(Of Integer)
      Public Measures As Dual()
    End Class

    Private Class PivotNode
      Public Type As String
      Public Value As Dual
      Public ElementNumber As Integer
      Public Rows As List(Of Integer)
      Public MeasureIndex As Integer = -1
      Public Key As String
      Public CanExpand As Boolean
      Public CanCollapse As Boolean
      Public IsTotal As Boolean
      Public ReadOnly Children As New List(Of PivotNode)
      Public FirstLeaf As Integer
      Public LastLeaf As Integer
    End Class

    Private Class PivotLeaf
      Public Path As List(Of PivotNode)
      Public Rows As List(Of Integer)
      Public MeasureIndex As Integer = -1
      Public IsTotal As Boolean
    End Class

    Private ReadOnly Session As EngineSession
    Private ReadOnly Definition As JObject
    Private ReadOnly Expansion As PivotExpansion
    Private ReadOnly Dimensions As New List(Of CubeDimension)
    Private ReadOnly Measures As New List(Of CubeMeasure)
    Private ReadOnly PossibleRows As List(Of Integer)

    Public Sub New(pSession As EngineSession, pDefinition As JObject, pExpansion As PivotExpansion)
      Session = pSession
      Definition = pDefinition
      Expansion = If(pExpansion, New PivotExpansion)
      PossibleRows = Session.GetPossibleRows()
      Dim lContext As EvalContext = Session.CreateContext(PossibleRows)
      For Each lDimension As JObject In If(Definition("qDimensions"), New JArray)
        Dim lCubeDimension As New CubeDimension With {.Definition = lDimension}
        Dim lFieldDefinition As String = CStr(lDimension.SelectToken("qDef.qFieldDefs[0]"))
        If lFieldDefinition Is Nothing Then Throw New EngineException(6002, "A hypercube dimension has no field definition.")
        If lFieldDefinition.StartsWith("=") Then
          lCubeDimension.Calculation = Expression.Parse(lFieldDefinition, lContext)
        Else
          lCubeDimension.Field = Session.App.FindField(lFieldDefinition.Trim("["c, "]"c))
          If lCubeDimension.Field < 0 Then Throw New EngineException(6002, "The field '" & lFieldDefinition & "' does not exist.")
        End If
        lCubeDimension.Title = If(CStr(lDimension.SelectToken("qDef.qFieldLabels[0]")), lFieldDefinition.TrimStart("="c))
        If lCubeDimension.Title = String.Empty Then lCubeDimension.Title = lFieldDefinition.TrimStart("="c)
        Dimensions.Add(lCubeDimension)
      Next
      For Each lMeasure As JObject In If(Definition("qMeasures"), New JArray)
        Dim lExpression As String = If(CStr(lMeasure.SelectToken("qDef.qDef")), String.Empty)
        Dim lLabel As String = Session.EvaluateStringProperty(lMeasure.SelectToken("qDef.qLabelExpression"), CStr(lMeasure.SelectToken("qDef.qLabel")))
        Measures.Add(New CubeMeasure With {.Definition = lMeasure, .Calculation = Expression.Parse(lExpression, lContext), .Title = If(String.IsNullOrEmpty(lLabel), lExpression, lLabel)})
      Next
    End Sub

    Private ReadOnly Property Mode As String
      Get
        Return If(CStr(Definition("qMode")), "S").ToUpperInvariant
      End Get
    End Property

    Private ReadOnly Property IsPivot As Boolean
      Get
        Return Mode = "P" OrElse Mode = "K" OrElse Mode = "T"
      End Get
    End Property

#Region "Values"

    ''' <summary>The element number and value of a dimension on a data row (-2 and Nothing for null).</summary>
    Private Function DimensionValue(pDimension As CubeDimension, pRow As Integer) As Tuple(Of Integer, Dual)
      If pDimension.Field >= 0 Then
        Dim lIndex As Integer = Session.App.Fields(pDimension.Field).RowValueIndexes(pRow)
        Return Tuple.Create(If(lIndex < 0, -2, lIndex), If(lIndex < 0, Nothing, Session.App.Fields(pDimension.Field).Values(lIndex)))
      End If
      Dim lValue As Dual = pDimension.Calculation.Eval(Session.CreateContext(PossibleRows).WithRow(pRow))
      If lValue Is Nothing Then Return Tuple.Create(-2, CType(Nothing, Dual))
      Dim lElement As Integer
      If Not pDimension.CalculatedIndexes.TryGetValue(lValue.Key, lElement) Then
        lElement = pDimension.CalculatedValues.Count
        pDimension.CalculatedValues.Add(lValue)
        pDimension.CalculatedIndexes.Add(lValue.Key, lElement)
      End If
      Return Tuple.Create(lElement, lValue)
    End Function

    Private Function MeasureValue(pMeasure As CubeMeasure, pRows As IList(Of Integer)) As Dual
      Return pMeasure.Calculation.Eval(Session.CreateContext(pRows))
    End Function

    Private Function MeasureCell(pMeasure As CubeMeasure, pValue As Dual) As JObject
      Dim lCell As New JObject
      If pValue Is Nothing Then
        lCell("qText") = "-"
        lCell("qNum") = "NaN"
        lCell("qIsNull") = True
      Else
        lCell("qText") = If(pValue.IsNumeric, FormatMeasure(pMeasure, pValue.Num), pValue.Text)
        lCell("qNum") = NumberToken(pValue.Num)
      End If
      lCell("qElemNo") = 0
      lCell("qState") = "L"
      Return lCell
    End Function

    Private Function FormatMeasure(pMeasure As CubeMeasure, pNum As Double) As String
      Dim lFormat As JObject = TryCast(pMeasure.Definition.SelectToken("qDef.qNumFormat"), JObject)
      If lFormat Is Nothing OrElse CStr(lFormat("qType")) = "U" Then Return Expression.FormatAuto(pNum)
      Return Expression.FormatNumber(pNum, lFormat)
    End Function

    Friend Shared Function NumberToken(pNum As Double) As JToken
      If Double.IsNaN(pNum) Then Return New JValue("NaN")
      Return New JValue(pNum)
    End Function

    ''' <summary>Compares two values of a dimension by its first sort criteria (numeric, then text,
    ''' then load order, the default); nulls go last.</summary>
    Private Function CompareDimensionValues(pDimension As CubeDimension, pLeft As Tuple(Of Integer, Dual), pRight As Tuple(Of Integer, Dual)) As Integer
      If pLeft.Item2 Is Nothing OrElse pRight.Item2 Is Nothing Then
        Return If(pLeft.Item2 Is Nothing, 1, 0) - If(pRight.Item2 Is Nothing, 1, 0)
      End If
      Dim lCriteria As JToken = pDimension.Definition.SelectToken("qDef.qSortCriterias[0]")
      Dim lResult As Integer = 0
      If lCriteria IsNot Nothing Then
        Dim lNumeric As Integer = CInt(If(lCriteria("qSortByNumeric"), 0))
        If lNumeric <> 0 AndAlso lResult = 0 Then
          If pLeft.Item2.IsNumeric AndAlso pRight.Item2.IsNumeric Then
            lResult = lNumeric * pLeft.Item2.Num.CompareTo(pRight.Item2.Num)
          ElseIf pLeft.Item2.IsNumeric <> pRight.Item2.IsNumeric Then
            lResult = If(pLeft.Item2.IsNumeric, -1, 1)
          End If
        End If
        Dim lAscii As Integer = CInt(If(lCriteria("qSortByAscii"), 0))
        If lAscii <> 0 AndAlso lResult = 0 Then lResult = lAscii * String.Compare(pLeft.Item2.Text, pRight.Item2.Text, StringComparison.OrdinalIgnoreCase)
        Dim lLoadOrder As Integer = CInt(If(lCriteria("qSortByLoadOrder"), 0))
        If lLoadOrder <> 0 AndAlso lResult = 0 Then lResult = lLoadOrder * pLeft.Item1.CompareTo(pRight.Item1)
      End If
      If lResult = 0 Then lResult = pLeft.Item1.CompareTo(pRight.Item1)
      If CBool(If(pDimension.Definition.SelectToken("qDef.qReverseSort"), False)) Then lResult = -lResult
      Return lResult
    End Function

    Private Function DimensionCell(pDimension As CubeDimension, pElement As Integer, pValue As Dual) As JObject
      Dim lCell As New JObject
      If pValue Is Nothing Then
        lCell("qText") = "-"
        lCell("qNum") = "NaN"
        lCell("qElemNo") = -2
        lCell("qState") = "O"
        lCell("qIsNull") = True
      Else
        lCell("qText") = pValue.Text
        lCell("qNum") = NumberToken(pValue.Num)
        lCell("qElemNo") = pElement
        lCell("qState") = If(pDimension.Field >= 0, Session.GetValueState(pDimension.Field, pElement), "O")
      End If
      Return lCell
    End Function

    Private Function AttributeValues(pDefinition As JObject, pRows As IList(Of Integer), pRow As Integer) As JObject
      Dim lValues As New JArray
      For Each lAttribute As JObject In If(pDefinition("qAttributeExpressions"), New JArray)
        Dim lContext As EvalContext = Session.CreateContext(pRows)
        If pRow >= 0 Then lContext = lContext.WithRow(pRow)
        Dim lValue As Dual = Expression.Evaluate(If(CStr(lAttribute("qExpression")), String.Empty), lContext)
        lValues.Add(New JObject From {{"qText", If(lValue Is Nothing, "", lValue.Text)}, {"qNum", NumberToken(If(lValue Is Nothing, Double.NaN, lValue.Num))}})
      Next
      Return New JObject From {{"qValues", lValues}}
    End Function

#End Region

#Region "Straight"

    Private Function BuildStraightRows() As List(Of CubeRow)
      Dim lGroups As New Dictionary(Of String, CubeRow)
      Dim lOrder As New List(Of CubeRow)
      For Each lRow As Integer In PossibleRows
        Dim lElements(Dimensions.Count - 1) As Integer
        Dim lValues(Dimensions.Count - 1) As Dual
        Dim lSuppressed As Boolean = False
        For lIndex As Integer = 0 To Dimensions.Count - 1
          Dim lValue = DimensionValue(Dimensions(lIndex), lRow)
          If lValue.Item2 Is Nothing AndAlso CBool(If(Dimensions(lIndex).Definition("qNullSuppression"), False)) Then lSuppressed = True
          lElements(lIndex) = lValue.Item1
          lValues(lIndex) = lValue.Item2
        Next
        If lSuppressed Then Continue For
        Dim lKey As String = String.Join(",", lElements)
        Dim lGroup As CubeRow = Nothing
        If Not lGroups.TryGetValue(lKey, lGroup) Then
          lGroup = New CubeRow With {.Elements = lElements, .Values = lValues}
          lGroups.Add(lKey, lGroup)
          lOrder.Add(lGroup)
        End If
        lGroup.Rows.Add(lRow)
      Next
      If Dimensions.Count = 0 AndAlso lOrder.Count = 0 AndAlso Measures.Count > 0 Then lOrder.Add(New CubeRow With {.Elements = {}, .Values = {}})
      If Dimensions.Count = 0 AndAlso lOrder.Count = 1 Then
        lOrder(0).Rows.Clear()
        lOrder(0).Rows.AddRange(PossibleRows)
      End If
      For Each lGroup In lOrder
        lGroup.Measures = Measures.Select(Function(m) MeasureValue(m, lGroup.Rows)).ToArray
      Next
      If CBool(If(Definition("qSuppressZero"), False)) Then
        lOrder.RemoveAll(Function(g) g.Measures.Length > 0 AndAlso g.Measures.All(Function(v) v Is Nothing OrElse (v.IsNumeric AndAlso v.Num = 0)))
      End If
      If CBool(If(Definition("qSuppressMissing"), False)) Then
        lOrder.RemoveAll(Function(g) g.Measures.Length > 0 AndAlso g.Measures.All(Function(v) v Is Nothing))
      End If
      Dim lSortOrder As List(Of Integer) = EffectiveSortOrder().Where(Function(i) i >= 0).ToList
      Dim lSorted = lOrder.Select(Function(g, i) Tuple.Create(g, i)).ToList
      lSorted.Sort(Function(a, b)
                     For Each lColumn As Integer In lSortOrder
                       Dim lResult As Integer = CompareColumn(lColumn, a.Item1, b.Item1)
                       If lResult <> 0 Then Return lResult
                     Next
                     Return a.Item2.CompareTo(b.Item2)
                   End Function)
      Return lSorted.Select(Function(t) t.Item1).ToList
    End Function

    Private Function CompareColumn(pColumn As Integer, pLeft As CubeRow, pRight As CubeRow) As Integer
      If pColumn < Dimensions.Count Then
        Return CompareDimensionValues(Dimensions(pColumn), Tuple.Create(pLeft.Elements(pColumn), pLeft.Values(pColumn)), Tuple.Create(pRight.Elements(pColumn), pRight.Values(pColumn)))
      End If
      Dim lMeasure As Integer = pColumn - Dimensions.Count
      If lMeasure >= Measures.Count Then Return 0
      Dim lDirection As Integer = CInt(If(Measures(lMeasure).Definition.SelectToken("qSortBy.qSortByNumeric"), -1))
      If lDirection = 0 Then Return 0
      Dim lLeft As Dual = pLeft.Measures(lMeasure)
      Dim lRight As Dual = pRight.Measures(lMeasure)
      Dim lLeftNum As Double = If(lLeft Is Nothing OrElse Not lLeft.IsNumeric, Double.NaN, lLeft.Num)
      Dim lRightNum As Double = If(lRight Is Nothing OrElse Not lRight.IsNumeric, Double.NaN, lRight.Num)
      If Double.IsNaN(lLeftNum) OrElse Double.IsNaN(lRightNum) Then Return If(Double.IsNaN(lLeftNum), 1, 0) - If(Double.IsNaN(lRightNum), 1, 0)
      Return lDirection * lLeftNum.CompareTo(lRightNum)
    End Function

    Private Function EffectiveSortOrder() As List(Of Integer)
      Dim lOrder As New List(Of Integer)
      For Each lIndex As JToken In If(Definition("qInterColumnSortOrder"), New JArray)
        Dim lValue As Integer = CInt(lIndex)
        If lValue < Dimensions.Count + Measures.Count AndAlso Not lOrder.Contains(lValue) Then lOrder.Add(lValue)
      Next
      For lIndex As Integer = 0 To Dimensions.Count + Measures.Count - 1
        If Not lOrder.Contains(lIndex) Then lOrder.Add(lIndex)
      Next
      Return lOrder
    End Function

    Private Function StraightRowCells(pRow As CubeRow) As JArray
      Dim lCells As New JArray
      For lIndex As Integer = 0 To Dimensions.Count - 1
        Dim lCell As JObject = DimensionCell(Dimensions(lIndex), pRow.Elements(lIndex), pRow.Values(lIndex))
        If Dimensions(lIndex).Definition("qAttributeExpressions") IsNot Nothing Then lCell("qAttrExps") = AttributeValues(Dimensions(lIndex).Definition, pRow.Rows, If(pRow.Rows.Count > 0, pRow.Rows(0), -1))
        lCells.Add(lCell)
      Next
      For lIndex As Integer = 0 To Measures.Count - 1
        Dim lCell As JObject = MeasureCell(Measures(lIndex), pRow.Measures(lIndex))
        If Measures(lIndex).Definition("qAttributeExpressions") IsNot Nothing Then lCell("qAttrExps") = AttributeValues(Measures(lIndex).Definition, pRow.Rows, -1)
        lCells.Add(lCell)
      Next
      Return lCells
    End Function

    ''' <summary>GetHyperCubeData: the cells of each page, as qMatrix rows of dimension then measure cells.</summary>
    Public Function GetData(pPages As JArray) As JArray
      If IsPivot Then Throw New EngineException(6003, "GetHyperCubeData is not served for a hypercube in pivot mode.")
      Dim lRows As List(Of CubeRow) = BuildStraightRows()
      Dim lPages As New JArray
      For Each lPage As JObject In If(pPages, New JArray)
        Dim lTop As Integer = CInt(lPage("qTop")), lLeft As Integer = CInt(lPage("qLeft"))
        Dim lHeight As Integer = CInt(lPage("qHeight")), lWidth As Integer = CInt(lPage("qWidth"))
        Dim lMatrix As New JArray
        For lRowIndex As Integer = lTop To Math.Min(lRows.Count, lTop + lHeight) - 1
          Dim lCells As JArray = StraightRowCells(lRows(lRowIndex))
          Dim lCut As New JArray
          For lColumn As Integer = lLeft To Math.Min(lCells.Count, lLeft + lWidth) - 1
            lCut.Add(lCells(lColumn))
          Next
          lMatrix.Add(lCut)
        Next
        lPages.Add(New JObject From {{"qMatrix", lMatrix}, {"qTails", New JArray}, {"qArea", New JObject From {{"qLeft", lLeft}, {"qTop", lTop}, {"qWidth", If(lMatrix.Count = 0, 0, CType(lMatrix(0), JArray).Count)}, {"qHeight", lMatrix.Count}}}})
      Next
      Return lPages
    End Function

#End Region

#Region "Pivot"

    ''' <summary>The pivot columns in order, dimension indexes and -1 for the measures, split into
    ''' the left and the top axis by qNoOfLeftDims (-1 or absent: all dimensions on the left).</summary>
    Private Function PivotAxes() As Tuple(Of List(Of Integer), List(Of Integer))
      Dim lColumns As New List(Of Integer)
      For Each lIndex As JToken In If(Definition("qInterColumnSortOrder"), New JArray)
        Dim lValue As Integer = CInt(lIndex)
        If (lValue = -1 OrElse lValue < Dimensions.Count) AndAlso Not lColumns.Contains(lValue) Then lColumns.Add(lValue)
      Next
      For lIndex As Integer = 0 To Dimensions.Count - 1
        If Not lColumns.Contains(lIndex) Then lColumns.Add(lIndex)
      Next
      If Measures.Count > 1 Then
        If Not lColumns.Contains(-1) Then lColumns.Add(-1)
      Else
        lColumns.Remove(-1)
      End If
      Dim lLeftCount As Integer = CInt(If(Definition("qNoOfLeftDims"), -1))
      If lLeftCount < 0 Then lLeftCount = lColumns.Where(Function(c) c >= 0).Count
      lLeftCount = Math.Min(lLeftCount, lColumns.Count)
      Return Tuple.Create(lColumns.Take(lLeftCount).ToList, lColumns.Skip(lLeftCount).ToList)
    End Function

    Private Function BuildAxis(pAxis As List(Of Integer), pLevel As Integer, pRows As List(Of Integer), pKey As String, pExpansion As AxisExpansion, pAllExpanded As Boolean) As List(Of PivotNode)
      Dim lNodes As New List(Of PivotNode)
      If pLevel >= pAxis.Count Then Return lNodes
      If pAxis(pLevel) = -1 Then
        For lMeasure As Integer = 0 To Measures.Count - 1
          Dim lNode As New PivotNode With {.Type = "P", .Value = Dual.FromText(Measures(lMeasure).Title), .ElementNumber = lMeasure, .Rows = pRows, .MeasureIndex = lMeasure, .Key = pKey & "/P" & lMeasure}
          lNode.Children.AddRange(BuildAxis(pAxis, pLevel + 1, pRows, lNode.Key, pExpansion, pAllExpanded))
          lNodes.Add(lNode)
        Next
        Return lNodes
      End If
      Dim lDimension As CubeDimension = Dimensions(pAxis(pLevel))
      Dim lGroups As New Dictionary(Of Integer, Tuple(Of Tuple(Of Integer, Dual), List(Of Integer)))
      For Each lRow As Integer In pRows
        Dim lValue = DimensionValue(lDimension, lRow)
        If lValue.Item2 Is Nothing AndAlso CBool(If(lDimension.Definition("qNullSuppression"), False)) Then Continue For
        If Not lGroups.ContainsKey(lValue.Item1) Then lGroups.Add(lValue.Item1, Tuple.Create(lValue, New List(Of Integer)))
        lGroups(lValue.Item1).Item2.Add(lRow)
      Next
      Dim lSorted = lGroups.Values.ToList
      lSorted.Sort(Function(a, b) CompareDimensionValues(lDimension, a.Item1, b.Item1))
      Dim lIsLastDimension As Boolean = Not pAxis.Skip(pLevel + 1).Any(Function(c) c >= 0)
      For Each lGroup In lSorted
        Dim lNode As New PivotNode With {.Type = If(lGroup.Item1.Item2 Is Nothing, "U", "N"), .Value = lGroup.Item1.Item2, .ElementNumber = lGroup.Item1.Item1, .Rows = lGroup.Item2, .Key = pKey & "/" & lGroup.Item1.Item1}
        If lIsLastDimension OrElse pAllExpanded OrElse pExpansion.IsExpanded(lNode.Key) Then
          lNode.Children.AddRange(BuildAxis(pAxis, pLevel + 1, lNode.Rows, lNode.Key, pExpansion, pAllExpanded))
          lNode.CanCollapse = Not lIsLastDimension
        Else
          lNode.CanExpand = True
          lNode.Children.AddRange(PseudoBelow(pAxis, pLevel, lNode.Rows, lNode.Key))
        End If
        lNodes.Add(lNode)
      Next
      If CBool(If(lDimension.Definition("qShowTotal"), False)) AndAlso lNodes.Count > 0 Then
        Dim lLabel As String = Session.EvaluateStringProperty(lDimension.Definition("qTotalLabel"), "Totals")
        Dim lTotal As New PivotNode With {.Type = "T", .Value = Dual.FromText(If(String.IsNullOrEmpty(lLabel), "Totals", lLabel)), .ElementNumber = -1, .Rows = pRows, .Key = pKey & "/T", .IsTotal = True}
        lTotal.Children.AddRange(PseudoBelow(pAxis, pLevel, pRows, lTotal.Key))
        lNodes.Add(lTotal)
      End If
      Return lNodes
    End Function

    ''' <summary>Under a collapsed node or a total the measures still split, when the pseudo
    ''' dimension lies deeper on this axis.</summary>
    Private Function PseudoBelow(pAxis As List(Of Integer), pLevel As Integer, pRows As List(Of Integer), pKey As String) As List(Of PivotNode)
      Dim lPseudoLevel As Integer = pAxis.IndexOf(-1)
      If lPseudoLevel <= pLevel Then Return New List(Of PivotNode)
      Dim lNodes As New List(Of PivotNode)
      For lMeasure As Integer = 0 To Measures.Count - 1
        lNodes.Add(New PivotNode With {.Type = "P", .Value = Dual.FromText(Measures(lMeasure).Title), .ElementNumber = lMeasure, .Rows = pRows, .MeasureIndex = lMeasure, .Key = pKey & "/P" & lMeasure})
      Next
      Return lNodes
    End Function

    Private Shared Sub CollectLeaves(pNodes As List(Of PivotNode), pPath As List(Of PivotNode), pLeaves As List(Of PivotLeaf))
      For Each lNode In pNodes
        pPath.Add(lNode)
        lNode.FirstLeaf = pLeaves.Count
        If lNode.Children.Count = 0 Then
          pLeaves.Add(New PivotLeaf With {.Path = New List(Of PivotNode)(pPath), .Rows = lNode.Rows, .MeasureIndex = pPath.Where(Function(n) n.MeasureIndex >= 0).Select(Function(n) n.MeasureIndex).DefaultIfEmpty(-1).First, .IsTotal = pPath.Any(Function(n) n.IsTotal)})
        Else
          CollectLeaves(lNode.Children, pPath, pLeaves)
        End If
        lNode.LastLeaf = pLeaves.Count - 1
        pPath.RemoveAt(pPath.Count - 1)
      Next
    End Sub

    Private Class PivotStructure
      Public LeftAxis As List(Of Integer)
      Public TopAxis As List(Of Integer)
      Public LeftNodes As List(Of PivotNode)
      Public TopNodes As List(Of PivotNode)
      Public LeftLeaves As New List(Of PivotLeaf)
      Public TopLeaves As New List(Of PivotLeaf)
    End Class

    Private Function BuildPivot() As PivotStructure
      Dim lAxes = PivotAxes()
      Dim lAllExpanded As Boolean = CBool(If(Definition("qAlwaysFullyExpanded"), False))
      Dim lStructure As New PivotStructure With {.LeftAxis = lAxes.Item1, .TopAxis = lAxes.Item2}
      lStructure.LeftNodes = BuildAxis(lAxes.Item1, 0, PossibleRows, "L", Expansion.Left, lAllExpanded)
      lStructure.TopNodes = BuildAxis(lAxes.Item2, 0, PossibleRows, "T", Expansion.Top, lAllExpanded)
      CollectLeaves(lStructure.LeftNodes, New List(Of PivotNode), lStructure.LeftLeaves)
      CollectLeaves(lStructure.TopNodes, New List(Of PivotNode), lStructure.TopLeaves)
      If lStructure.LeftAxis.Count = 0 Then lStructure.LeftLeaves.Add(New PivotLeaf With {.Path = New List(Of PivotNode), .Rows = PossibleRows})
      If lStructure.TopAxis.Count = 0 Then lStructure.TopLeaves.Add(New PivotLeaf With {.Path = New List(Of PivotNode), .Rows = PossibleRows})
      Return lStructure
    End Function

    Private Function PivotNodeJson(pNode As PivotNode, pFirst As Integer, pLast As Integer) As JObject
      Dim lSubNodes As New JArray
      For Each lChild In pNode.Children
        If lChild.LastLeaf >= pFirst AndAlso lChild.FirstLeaf <= pLast Then lSubNodes.Add(PivotNodeJson(lChild, pFirst, pLast))
      Next
      Return New JObject From {
        {"qText", If(pNode.Value Is Nothing, "-", pNode.Value.Text)},
        {"qElemNo", pNode.ElementNumber},
        {"qValue", NumberToken(If(pNode.Value Is Nothing, Double.NaN, pNode.Value.Num))},
        {"qCanExpand", pNode.CanExpand},
        {"qCanCollapse", pNode.CanCollapse},
        {"qType", pNode.Type},
        {"qUp", 0},
        {"qDown", 0},
        {"qSubNodes", lSubNodes},
        {"qAttrExps", New JObject From {{"qValues", New JArray}}},
        {"qAttrDims", New JObject From {{"qValues", New JArray}}}}
    End Function

    Private Function PivotCell(pLeft As PivotLeaf, pTop As PivotLeaf, pTopRows As HashSet(Of Integer)) As JObject
      Dim lRows As List(Of Integer) = pLeft.Rows.Where(Function(r) pTopRows.Contains(r)).ToList
      Dim lMeasureIndex As Integer = If(pLeft.MeasureIndex >= 0, pLeft.MeasureIndex, Math.Max(pTop.MeasureIndex, 0))
      If Measures.Count = 0 Then Return New JObject From {{"qText", "-"}, {"qNum", "NaN"}, {"qElemNo", -1}, {"qType", "U"}}
      Dim lValue As Dual = If(lRows.Count = 0, Nothing, MeasureValue(Measures(lMeasureIndex), lRows))
      If lValue Is Nothing Then Return New JObject From {{"qText", "-"}, {"qNum", "NaN"}, {"qElemNo", -1}, {"qType", "U"}}
      Return New JObject From {
        {"qText", If(lValue.IsNumeric, FormatMeasure(Measures(lMeasureIndex), lValue.Num), lValue.Text)},
        {"qNum", NumberToken(lValue.Num)},
        {"qElemNo", 0},
        {"qType", If(pLeft.IsTotal OrElse pTop.IsTotal, "T", "V")}}
    End Function

    ''' <summary>GetHyperCubePivotData: per page the left nodes of its rows, the top nodes of its
    ''' columns and the data cells.</summary>
    Public Function GetPivotData(pPages As JArray) As JArray
      If Not IsPivot Then Throw New EngineException(6003, "GetHyperCubePivotData is only served for a hypercube in pivot mode.")
      Dim lStructure As PivotStructure = BuildPivot()
      Dim lPages As New JArray
      For Each lPage As JObject In If(pPages, New JArray)
        Dim lTop As Integer = Math.Max(0, CInt(lPage("qTop"))), lLeft As Integer = Math.Max(0, CInt(lPage("qLeft")))
        Dim lLastRow As Integer = Math.Min(lStructure.LeftLeaves.Count, lTop + CInt(lPage("qHeight"))) - 1
        Dim lLastColumn As Integer = Math.Min(lStructure.TopLeaves.Count, lLeft + CInt(lPage("qWidth"))) - 1
        Dim lLeftNodes As New JArray, lTopNodes As New JArray, lData As New JArray
        For Each lNode In lStructure.LeftNodes
          If lNode.LastLeaf >= lTop AndAlso lNode.FirstLeaf <= lLastRow Then lLeftNodes.Add(PivotNodeJson(lNode, lTop, lLastRow))
        Next
        For Each lNode In lStructure.TopNodes
          If lNode.LastLeaf >= lLeft AndAlso lNode.FirstLeaf <= lLastColumn Then lTopNodes.Add(PivotNodeJson(lNode, lLeft, lLastColumn))
        Next
        Dim lTopRows = lStructure.TopLeaves.Select(Function(l) New HashSet(Of Integer)(l.Rows)).ToList
        For lRow As Integer = lTop To lLastRow
          Dim lCells As New JArray
          For lColumn As Integer = lLeft To lLastColumn
            lCells.Add(PivotCell(lStructure.LeftLeaves(lRow), lStructure.TopLeaves(lColumn), lTopRows(lColumn)))
          Next
          lData.Add(lCells)
        Next
        lPages.Add(New JObject From {{"qLeft", lLeftNodes}, {"qTop", lTopNodes}, {"qData", lData},
                                    {"qArea", New JObject From {{"qLeft", lLeft}, {"qTop", lTop}, {"qWidth", Math.Max(0, lLastColumn - lLeft + 1)}, {"qHeight", Math.Max(0, lLastRow - lTop + 1)}}}})
      Next
      Return lPages
    End Function

    ''' <summary>ExpandLeft/CollapseLeft (pLeftSide) and ExpandTop/CollapseTop. On the left qRow is
    ''' the data row and qCol the header column; on top qRow is the header row and qCol the data
    ''' column.</summary>
    Public Sub SetExpansion(pLeftSide As Boolean, pRow As Integer, pColumn As Integer, pAll As Boolean, pExpand As Boolean)
      Dim lAxis As AxisExpansion = If(pLeftSide, Expansion.Left, Expansion.Top)
      If pAll Then
        lAxis.SetAll(pExpand)
        Return
      End If
      Dim lStructure As PivotStructure = BuildPivot()
      Dim lLeaves As List(Of PivotLeaf) = If(pLeftSide, lStructure.LeftLeaves, lStructure.TopLeaves)
      Dim lLeafIndex As Integer = If(pLeftSide, pRow, pColumn)
      Dim lLevel As Integer = If(pLeftSide, pColumn, pRow)
      If lLeafIndex < 0 OrElse lLeafIndex >= lLeaves.Count OrElse lLevel < 0 OrElse lLevel >= lLeaves(lLeafIndex).Path.Count Then
        Throw New EngineException(6004, "There is no pivot node at row " & pRow & ", column " & pColumn & ".")
      End If
      Dim lNode As PivotNode = lLeaves(lLeafIndex).Path(lLevel)
      If lNode.Type <> "N" AndAlso lNode.Type <> "U" Then Throw New EngineException(6004, "The pivot node at row " & pRow & ", column " & pColumn & " cannot be expanded or collapsed.")
      lAxis.SetExpanded(lNode.Key, pExpand)
    End Sub

#End Region

#Region "Layout"

    Private Function DimensionInfo(pDimension As CubeDimension) As JObject
      Dim lInfo As New JObject
      CopyCustomProperties(pDimension.Definition, lInfo)
      CopyCustomProperties(TryCast(pDimension.Definition("qDef"), JObject), lInfo)
      lInfo("qFallbackTitle") = pDimension.Title
      lInfo("qApprMaxGlyphCount") = 10
      Dim lCardinal As Integer = If(pDimension.Field >= 0, Session.App.Fields(pDimension.Field).Values.Count, pDimension.CalculatedValues.Count)
      lInfo("qCardinal") = lCardinal
      lInfo("qLocked") = pDimension.Field >= 0 AndAlso Session.IsLocked(pDimension.Field)
      lInfo("qSortIndicator") = "A"
      lInfo("qGroupFallbackTitles") = New JArray(pDimension.Title)
      lInfo("qGroupPos") = 0
      lInfo("qStateCounts") = If(pDimension.Field >= 0, Session.GetStateCounts(pDimension.Field), New JObject)
      lInfo("qTags") = New JArray
      Dim lNumeric As Boolean = pDimension.Field >= 0 AndAlso Session.App.Fields(pDimension.Field).Values.Count > 0 AndAlso Session.App.Fields(pDimension.Field).Values.All(Function(v) v.IsNumeric)
      lInfo("qDimensionType") = If(lNumeric, "N", "D")
      lInfo("qGrouping") = "N"
      lInfo("qNumFormat") = New JObject From {{"qType", "U"}, {"qnDec", 0}, {"qUseThou", 0}}
      lInfo("qIsAutoFormat") = True
      lInfo("qGroupFieldDefs") = New JArray(CStr(pDimension.Definition.SelectToken("qDef.qFieldDefs[0]")))
      lInfo("qIsCalculated") = pDimension.Field < 0
      lInfo("qAttrExprInfo") = AttributeInfos(pDimension.Definition)
      lInfo("qAttrDimInfo") = New JArray
      lInfo("qCardinalities") = New JObject From {{"qCardinal", lCardinal}, {"qHypercubeCardinal", lCardinal}}
      Return lInfo
    End Function

    Private Function MeasureInfo(pMeasure As CubeMeasure) As JObject
      Dim lInfo As New JObject
      CopyCustomProperties(pMeasure.Definition, lInfo)
      CopyCustomProperties(TryCast(pMeasure.Definition("qDef"), JObject), lInfo)
      lInfo("qFallbackTitle") = pMeasure.Title
      lInfo("qApprMaxGlyphCount") = 10
      lInfo("qCardinal") = 0
      lInfo("qSortIndicator") = "D"
      Dim lFormat As JObject = TryCast(pMeasure.Definition.SelectToken("qDef.qNumFormat"), JObject)
      lInfo("qNumFormat") = If(lFormat IsNot Nothing, lFormat.DeepClone, New JObject From {{"qType", "U"}, {"qnDec", 10}, {"qUseThou", 0}})
      lInfo("qIsAutoFormat") = lFormat Is Nothing OrElse CStr(lFormat("qType")) = "U"
      lInfo("qAttrExprInfo") = AttributeInfos(pMeasure.Definition)
      lInfo("qAttrDimInfo") = New JArray
      Return lInfo
    End Function

    Private Shared Function AttributeInfos(pDefinition As JObject) As JArray
      Dim lInfos As New JArray
      For Each lAttribute As JObject In If(pDefinition("qAttributeExpressions"), New JArray)
        Dim lInfo As New JObject
        CopyCustomProperties(lAttribute, lInfo)
        lInfo("qFallbackTitle") = ""
        lInfos.Add(lInfo)
      Next
      Return lInfos
    End Function

    ''' <summary>Properties that the engine does not know (no "q" prefix) are handed on unchanged.</summary>
    Friend Shared Sub CopyCustomProperties(pFrom As JObject, pTo As JObject)
      If pFrom Is Nothing Then Return
      For Each lProperty In pFrom.Properties
        If Not (lProperty.Name.Length > 1 AndAlso lProperty.Name(0) = "q"c AndAlso Char.IsUpper(lProperty.Name(1))) Then pTo(lProperty.Name) = lProperty.Value.DeepClone
      Next
    End Sub

    ''' <summary>The qHyperCube layout of this definition, with the initial data fetch.</summary>
    Public Function Layout() As JObject
      Dim lLayout As New JObject
      CopyCustomProperties(Definition, lLayout)
      lLayout("qDimensionInfo") = New JArray(Dimensions.Select(Function(d) DimensionInfo(d)))
      lLayout("qMeasureInfo") = New JArray(Measures.Select(Function(m) MeasureInfo(m)))
      lLayout("qMode") = Mode
      lLayout("qColumnOrder") = If(Definition("qColumnOrder"), New JArray).DeepClone
      Dim lFetch As JArray = If(TryCast(Definition("qInitialDataFetch"), JArray), New JArray)
      If IsPivot Then
        Dim lStructure As PivotStructure = BuildPivot()
        lLayout("qNoOfLeftDims") = lStructure.LeftAxis.Count
        lLayout("qEffectiveInterColumnSortOrder") = New JArray(lStructure.LeftAxis.Concat(lStructure.TopAxis))
        lLayout("qSize") = New JObject From {{"qcx", lStructure.TopLeaves.Count}, {"qcy", lStructure.LeftLeaves.Count}}
        lLayout("qIndentMode") = CBool(If(Definition("qIndentMode"), False))
        lLayout("qAlwaysFullyExpanded") = CBool(If(Definition("qAlwaysFullyExpanded"), False))
        lLayout("qDataPages") = New JArray
        lLayout("qPivotDataPages") = GetPivotData(lFetch)
      Else
        Dim lRowCount As Integer = BuildStraightRows().Count
        lLayout("qNoOfLeftDims") = CInt(If(Definition("qNoOfLeftDims"), -1))
        lLayout("qEffectiveInterColumnSortOrder") = New JArray(EffectiveSortOrder())
        lLayout("qSize") = New JObject From {{"qcx", Dimensions.Count + Measures.Count}, {"qcy", lRowCount}}
        lLayout("qDataPages") = GetData(lFetch)
      End If
      Dim lTotals As New JArray
      For Each lMeasure In Measures
        Dim lCell As JObject = MeasureCell(lMeasure, MeasureValue(lMeasure, PossibleRows))
        lCell("qElemNo") = -1
        lTotals.Add(lCell)
      Next
      lLayout("qGrandTotalRow") = lTotals
      lLayout("qHasOtherValues") = False
      lLayout("qCalcCondMsg") = ""
      lLayout("qLastExpandedPos") = New JObject From {{"qx", 0}, {"qy", 0}}
      Return lLayout
    End Function

#End Region

  End Class

End Namespace
