' Stand-in for a Qlik Sense engine: the small expression language of its measures, calculated
' dimensions, variables and EvaluateEx. Served: numbers, 'strings', field names (plain or in
' [brackets]), variable names, $(variable) and $(=expression) expansion, + - * / &, comparisons,
' and/or/not, the aggregations Sum, Count (also DISTINCT), Avg, Min, Max, Only, Concat over the
' rows in scope, and If, Year, Month, Day, Today, Now, Num, Text, Round, Fabs, Upper, Lower, Len.
Namespace QlikEngine.StandIn

  ''' <summary>What an expression is evaluated against: the rows in scope and, inside an
  ''' aggregation, the current row.</summary>
  Public Class EvalContext
    Public Property App As EngineApp
    Public Property Rows As IList(Of Integer)
    Public Property Row As Integer = -1
    Public Property VariableDefinition As Func(Of String, String)

    Public Function WithRow(pRow As Integer) As EvalContext
      Return New EvalContext With {.App = App, .Rows = Rows, .Row = pRow, .VariableDefinition = VariableDefinition}
    End Function
  End Class

  Public Class Expression

    Private MustInherit Class Node
      Public MustOverride Function Eval(pContext As EvalContext) As Dual
    End Class

    Private Class ConstantNode : Inherits Node
      Public Value As Dual
      Public Overrides Function Eval(pContext As EvalContext) As Dual
        Return Value
      End Function
    End Class

    Private Class NameNode : Inherits Node
      Public Name As String
      Public Overrides Function Eval(pContext As EvalContext) As Dual
        Dim lField As Integer = pContext.App.FindField(Name)
        If lField >= 0 Then
          If pContext.Row >= 0 Then Return ValueAt(pContext, lField, pContext.Row)
          Return Only(pContext.Rows.Select(Function(r) ValueAt(pContext, lField, r)))
        End If
        Dim lDefinition As String = If(pContext.VariableDefinition Is Nothing, Nothing, pContext.VariableDefinition(Name))
        If lDefinition IsNot Nothing Then Return EvaluateVariable(lDefinition, pContext)
        Return Nothing
      End Function
    End Class

    Private Class UnaryNode : Inherits Node
      Public Op As String
      Public Operand As Node
      Public Overrides Function Eval(pContext As EvalContext) As Dual
        Dim lValue As Dual = Operand.Eval(pContext)
        If Op = "not" Then Return Bool(Not Truth(lValue))
        If lValue Is Nothing OrElse Not lValue.IsNumeric Then Return Nothing
        Return Dual.FromNumber(-lValue.Num)
      End Function
    End Class

    Private Class BinaryNode : Inherits Node
      Public Op As String
      Public Left As Node
      Public Right As Node
      Public Overrides Function Eval(pContext As EvalContext) As Dual
        Dim lLeft As Dual = Left.Eval(pContext)
        If Op = "and" Then Return Bool(Truth(lLeft) AndAlso Truth(Right.Eval(pContext)))
        If Op = "or" Then Return Bool(Truth(lLeft) OrElse Truth(Right.Eval(pContext)))
        Dim lRight As Dual = Right.Eval(pContext)
        Select Case Op
          Case "&"
            Return Dual.FromText(If(lLeft Is Nothing, "", lLeft.Text) & If(lRight Is Nothing, "", lRight.Text))
          Case "=", "<>", "<", ">", "<=", ">="
            If lLeft Is Nothing OrElse lRight Is Nothing Then Return Bool(False)
            Dim lCompare As Integer
            If lLeft.IsNumeric AndAlso lRight.IsNumeric Then
              lCompare = lLeft.Num.CompareTo(lRight.Num)
            Else
              lCompare = String.Compare(lLeft.Text, lRight.Text, StringComparison.OrdinalIgnoreCase)
            End If
            Select Case Op
              Case "=" : Return Bool(lCompare = 0)
              Case "<>" : Return Bool(lCompare <> 0)
              Case "<" : Return Bool(lCompare < 0)
              Case ">" : Return Bool(lCompare > 0)
              Case "<=" : Return Bool(lCompare <= 0)
              Case Else : Return Bool(lCompare >= 0)
            End Select
        End Select
        If lLeft Is Nothing OrElse lRight Is Nothing OrElse Not lLeft.IsNumeric OrElse Not lRight.IsNumeric Then Return Nothing
        Select Case Op
          Case "+" : Return Dual.FromNumber(lLeft.Num + lRight.Num)
          Case "-" : Return Dual.FromNumber(lLeft.Num - lRight.Num)
          Case "*" : Return Dual.FromNumber(lLeft.Num * lRight.Num)
          Case Else
            If lRight.Num = 0 Then Return Nothing
            Return Dual.FromNumber(lLeft.Num / lRight.Num)
        End Select
      End Function
    End Class

    Private Class FunctionNode : Inherits Node
      Public Name As String
      Public Distinct As Boolean
      Public Arguments As New List(Of Node)

      Private Function Argument(pIndex As Integer, pContext As EvalContext) As Dual
        If pIndex >= Arguments.Count Then Return Nothing
        Return Arguments(pIndex).Eval(pContext)
      End Function

      Private Function PerRow(pContext As EvalContext) As List(Of Dual)
        Dim lValues As New List(Of Dual)
        For Each lRow As Integer In pContext.Rows
          Dim lValue As Dual = Arguments(0).Eval(pContext.WithRow(lRow))
          If lValue IsNot Nothing Then lValues.Add(lValue)
        Next
        If Distinct Then lValues = lValues.GroupBy(Function(v) v.Key).Select(Function(g) g.First).ToList
        Return lValues
      End Function

      Public Overrides Function Eval(pContext As EvalContext) As Dual
        Select Case Name.ToLowerInvariant
          Case "sum"
            Return Dual.FromNumber(PerRow(pContext).Where(Function(v) v.IsNumeric).Sum(Function(v) v.Num))
          Case "count"
            Return Dual.FromNumber(PerRow(pContext).Count)
          Case "avg"
            Dim lNumbers = PerRow(pContext).Where(Function(v) v.IsNumeric).ToList
            Return If(lNumbers.Count = 0, Nothing, Dual.FromNumber(lNumbers.Average(Function(v) v.Num)))
          Case "min"
            Dim lNumbers = PerRow(pContext).Where(Function(v) v.IsNumeric).ToList
            Return If(lNumbers.Count = 0, Nothing, Dual.FromNumber(lNumbers.Min(Function(v) v.Num)))
          Case "max"
            Dim lNumbers = PerRow(pContext).Where(Function(v) v.IsNumeric).ToList
            Return If(lNumbers.Count = 0, Nothing, Dual.FromNumber(lNumbers.Max(Function(v) v.Num)))
          Case "only"
            Return Only(PerRow(pContext))
          Case "concat"
            Dim lSeparator As Dual = Argument(1, pContext)
            Return Dual.FromText(String.Join(If(lSeparator Is Nothing, "", lSeparator.Text), PerRow(pContext).Select(Function(v) v.Text).Distinct.OrderBy(Function(t) t)))
          Case "if"
            Return If(Truth(Argument(0, pContext)), Argument(1, pContext), Argument(2, pContext))
          Case "today"
            Return DateDual(Date.Today)
          Case "now"
            Return New Dual(Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), Date.Now.ToOADate)
          Case "year", "month", "day"
            Dim lValue As Dual = Argument(0, pContext)
            If lValue Is Nothing OrElse Not lValue.IsNumeric Then Return Nothing
            Dim lDate As Date = Date.FromOADate(lValue.Num)
            Return Dual.FromNumber(If(Name.ToLowerInvariant = "year", lDate.Year, If(Name.ToLowerInvariant = "month", lDate.Month, lDate.Day)))
          Case "num"
            Dim lValue As Dual = Argument(0, pContext)
            If lValue Is Nothing OrElse Not lValue.IsNumeric Then Return Nothing
            Dim lFormat As Dual = Argument(1, pContext)
            If lFormat Is Nothing Then Return Dual.FromNumber(lValue.Num)
            Return New Dual(FormatNumber(lValue.Num, New JObject From {{"qType", "F"}, {"qFmt", lFormat.Text}}), lValue.Num)
          Case "text"
            Dim lValue As Dual = Argument(0, pContext)
            Return If(lValue Is Nothing, Nothing, Dual.FromText(lValue.Text))
          Case "round"
            Dim lValue As Dual = Argument(0, pContext)
            If lValue Is Nothing OrElse Not lValue.IsNumeric Then Return Nothing
            Dim lStep As Dual = Argument(1, pContext)
            Dim lStepNum As Double = If(lStep Is Nothing OrElse Not lStep.IsNumeric OrElse lStep.Num = 0, 1, lStep.Num)
            Return Dual.FromNumber(Math.Round(lValue.Num / lStepNum, MidpointRounding.AwayFromZero) * lStepNum)
          Case "fabs", "abs"
            Dim lValue As Dual = Argument(0, pContext)
            Return If(lValue Is Nothing OrElse Not lValue.IsNumeric, Nothing, Dual.FromNumber(Math.Abs(lValue.Num)))
          Case "upper", "lower"
            Dim lValue As Dual = Argument(0, pContext)
            If lValue Is Nothing Then Return Nothing
            Return Dual.FromText(If(Name.ToLowerInvariant = "upper", lValue.Text.ToUpperInvariant, lValue.Text.ToLowerInvariant))
          Case "len"
            Dim lValue As Dual = Argument(0, pContext)
            Return Dual.FromNumber(If(lValue Is Nothing, 0, lValue.Text.Length))
          Case Else
            Throw New EngineException(6001, "Unknown function '" & Name & "'.")
        End Select
      End Function
    End Class

    Private ReadOnly Root As Node

    Private Sub New(pRoot As Node)
      Root = pRoot
    End Sub

    ''' <summary>Parses an expression; a leading "=" and $(...) expansions are handled here.</summary>
    Public Shared Function Parse(pText As String, pContext As EvalContext) As Expression
      Dim lText As String = Expand(If(pText, String.Empty), pContext).Trim
      If lText.StartsWith("=") Then lText = lText.Substring(1)
      Dim lParser As New Parser(Tokenize(lText))
      Dim lNode As Node = lParser.ParseExpression()
      If lParser.Position < lParser.Tokens.Count Then Throw New EngineException(6001, "Unexpected '" & lParser.Tokens(lParser.Position) & "' in expression '" & pText & "'.")
      Return New Expression(lNode)
    End Function

    Public Function Eval(pContext As EvalContext) As Dual
      Return Root.Eval(pContext)
    End Function

    Public Shared Function Evaluate(pText As String, pContext As EvalContext) As Dual
      Return Parse(pText, pContext).Eval(pContext)
    End Function

    ''' <summary>A variable's value: its definition evaluated when it starts with "=", else the text
    ''' itself (a number when it reads as one).</summary>
    Public Shared Function EvaluateVariable(pDefinition As String, pContext As EvalContext) As Dual
      If pDefinition.TrimStart.StartsWith("=") Then Return Evaluate(pDefinition, pContext)
      Dim lNumber As Double
      If Double.TryParse(pDefinition, NumberStyles.Float, CultureInfo.InvariantCulture, lNumber) Then Return New Dual(pDefinition, lNumber)
      Return Dual.FromText(pDefinition)
    End Function

    Private Shared Function Expand(pText As String, pContext As EvalContext) As String
      Dim lStart As Integer = pText.IndexOf("$(")
      Do While lStart >= 0
        Dim lDepth As Integer = 0
        Dim lEnd As Integer = -1
        For lIndex As Integer = lStart + 1 To pText.Length - 1
          If pText(lIndex) = "("c Then lDepth += 1
          If pText(lIndex) = ")"c Then
            lDepth -= 1
            If lDepth = 0 Then lEnd = lIndex : Exit For
          End If
        Next
        If lEnd < 0 Then Exit Do
        Dim lInner As String = pText.Substring(lStart + 2, lEnd - lStart - 2)
        Dim lReplacement As String
        If lInner.StartsWith("=") Then
          Dim lValue As Dual = Evaluate(lInner, pContext)
          lReplacement = If(lValue Is Nothing, String.Empty, If(lValue.IsNumeric, lValue.Num.ToString("R", CultureInfo.InvariantCulture), lValue.Text))
        Else
          lReplacement = If(If(pContext.VariableDefinition Is Nothing, Nothing, pContext.VariableDefinition(lInner.Trim)), String.Empty)
        End If
        pText = pText.Substring(0, lStart) & lReplacement & pText.Substring(lEnd + 1)
        lStart = pText.IndexOf("$(", lStart + lReplacement.Length)
      Loop
      Return pText
    End Function

    Private Shared Function Tokenize(pText As String) As List(Of String)
      Dim lTokens As New List(Of String)
      Dim lIndex As Integer = 0
      Do While lIndex < pText.Length
        Dim lChar As Char = pText(lIndex)
        If Char.IsWhiteSpace(lChar) Then
          lIndex += 1
        ElseIf lChar = "'"c OrElse lChar = """"c Then
          Dim lEnd As Integer = pText.IndexOf(lChar, lIndex + 1)
          If lEnd < 0 Then Throw New EngineException(6001, "Unterminated string in expression.")
          lTokens.Add("'" & pText.Substring(lIndex + 1, lEnd - lIndex - 1))
          lIndex = lEnd + 1
        ElseIf lChar = "["c Then
          Dim lEnd As Integer = pText.IndexOf("]"c, lIndex + 1)
          If lEnd < 0 Then Throw New EngineException(6001, "Unterminated field name in expression.")
          lTokens.Add("[" & pText.Substring(lIndex + 1, lEnd - lIndex - 1))
          lIndex = lEnd + 1
        ElseIf Char.IsDigit(lChar) OrElse (lChar = "."c AndAlso lIndex + 1 < pText.Length AndAlso Char.IsDigit(pText(lIndex + 1))) Then
          Dim lStart As Integer = lIndex
          Do While lIndex < pText.Length AndAlso (Char.IsDigit(pText(lIndex)) OrElse pText(lIndex) = "."c)
            lIndex += 1
          Loop
          lTokens.Add("#" & pText.Substring(lStart, lIndex - lStart))
        ElseIf Char.IsLetter(lChar) OrElse lChar = "_"c OrElse lChar = "%"c OrElse lChar = "$"c Then
          Dim lStart As Integer = lIndex
          Do While lIndex < pText.Length AndAlso (Char.IsLetterOrDigit(pText(lIndex)) OrElse pText(lIndex) = "_"c OrElse pText(lIndex) = "%"c OrElse pText(lIndex) = "$"c OrElse pText(lIndex) = "."c)
            lIndex += 1
          Loop
          lTokens.Add("[" & pText.Substring(lStart, lIndex - lStart))
        ElseIf lIndex + 1 < pText.Length AndAlso {"<=", ">=", "<>"}.Contains(pText.Substring(lIndex, 2)) Then
          lTokens.Add(pText.Substring(lIndex, 2))
          lIndex += 2
        Else
          lTokens.Add(lChar.ToString)
          lIndex += 1
        End If
      Loop
      Return lTokens
    End Function

    ''' <summary>Recursive descent over the tokens: strings start with ', numbers with #, names with [.</summary>
    Private Class Parser
      Public ReadOnly Tokens As List(Of String)
      Public Position As Integer

      Public Sub New(pTokens As List(Of String))
        Tokens = pTokens
      End Sub

      Private Function Peek() As String
        Return If(Position < Tokens.Count, Tokens(Position), Nothing)
      End Function

      Private Function IsWord(pWord As String) As Boolean
        Return Peek() IsNot Nothing AndAlso Peek().StartsWith("[") AndAlso String.Equals(Peek().Substring(1), pWord, StringComparison.OrdinalIgnoreCase)
      End Function

      Private Sub Expect(pToken As String)
        If Peek() <> pToken Then Throw New EngineException(6001, "'" & pToken & "' expected in expression.")
        Position += 1
      End Sub

      Public Function ParseExpression() As Node
        Dim lNode As Node = ParseAnd()
        Do While IsWord("or")
          Position += 1
          lNode = New BinaryNode With {.Op = "or", .Left = lNode, .Right = ParseAnd()}
        Loop
        Return lNode
      End Function

      Private Function ParseAnd() As Node
        Dim lNode As Node = ParseComparison()
        Do While IsWord("and")
          Position += 1
          lNode = New BinaryNode With {.Op = "and", .Left = lNode, .Right = ParseComparison()}
        Loop
        Return lNode
      End Function

      Private Function ParseComparison() As Node
        If IsWord("not") Then
          Position += 1
          Return New UnaryNode With {.Op = "not", .Operand = ParseComparison()}
        End If
        Dim lNode As Node = ParseConcat()
        If {"=", "<>", "<", ">", "<=", ">="}.Contains(Peek()) Then
          Dim lOp As String = Peek()
          Position += 1
          lNode = New BinaryNode With {.Op = lOp, .Left = lNode, .Right = ParseConcat()}
        End If
        Return lNode
      End Function

      Private Function ParseConcat() As Node
        Dim lNode As Node = ParseAdditive()
        Do While Peek() = "&"
          Position += 1
          lNode = New BinaryNode With {.Op = "&", .Left = lNode, .Right = ParseAdditive()}
        Loop
        Return lNode
      End Function

      Private Function ParseAdditive() As Node
        Dim lNode As Node = ParseMultiplicative()
        Do While Peek() = "+" OrElse Peek() = "-"
          Dim lOp As String = Peek()
          Position += 1
          lNode = New BinaryNode With {.Op = lOp, .Left = lNode, .Right = ParseMultiplicative()}
        Loop
        Return lNode
      End Function

      Private Function ParseMultiplicative() As Node
        Dim lNode As Node = ParseUnary()
        Do While Peek() = "*" OrElse Peek() = "/"
          Dim lOp As String = Peek()
          Position += 1
          lNode = New BinaryNode With {.Op = lOp, .Left = lNode, .Right = ParseUnary()}
        Loop
        Return lNode
      End Function

      Private Function ParseUnary() As Node
        If Peek() = "-" Then
          Position += 1
          Return New UnaryNode With {.Op = "-", .Operand = ParseUnary()}
        End If
        Return ParsePrimary()
      End Function

      Private Function ParsePrimary() As Node
        Dim lToken As String = Peek()
        If lToken Is Nothing Then Throw New EngineException(6001, "Unexpected end of expression.")
        Position += 1
        If lToken = "(" Then
          Dim lInner As Node = ParseExpression()
          Expect(")")
          Return lInner
        End If
        If lToken.StartsWith("'") Then Return New ConstantNode With {.Value = Dual.FromText(lToken.Substring(1))}
        If lToken.StartsWith("#") Then Return New ConstantNode With {.Value = Dual.FromNumber(Double.Parse(lToken.Substring(1), CultureInfo.InvariantCulture))}
        If lToken.StartsWith("[") Then
          If Peek() = "(" Then
            Position += 1
            Dim lFunction As New FunctionNode With {.Name = lToken.Substring(1)}
            If IsWord("distinct") Then
              lFunction.Distinct = True
              Position += 1
            End If
            If Peek() <> ")" Then
              lFunction.Arguments.Add(ParseExpression())
              Do While Peek() = ","
                Position += 1
                lFunction.Arguments.Add(ParseExpression())
              Loop
            End If
            Expect(")")
            Return lFunction
          End If
          Return New NameNode With {.Name = lToken.Substring(1)}
        End If
        Throw New EngineException(6001, "Unexpected '" & lToken & "' in expression.")
      End Function
    End Class

    Private Shared Function ValueAt(pContext As EvalContext, pField As Integer, pRow As Integer) As Dual
      Dim lIndex As Integer = pContext.App.Fields(pField).RowValueIndexes(pRow)
      Return If(lIndex < 0, Nothing, pContext.App.Fields(pField).Values(lIndex))
    End Function

    Private Shared Function Only(pValues As IEnumerable(Of Dual)) As Dual
      Dim lDistinct = pValues.Where(Function(v) v IsNot Nothing).GroupBy(Function(v) v.Key).ToList
      Return If(lDistinct.Count = 1, lDistinct(0).First, Nothing)
    End Function

    Private Shared Function Truth(pValue As Dual) As Boolean
      Return pValue IsNot Nothing AndAlso pValue.IsNumeric AndAlso pValue.Num <> 0
    End Function

    Private Shared Function Bool(pValue As Boolean) As Dual
      Return Dual.FromNumber(If(pValue, -1, 0))
    End Function

    Private Shared Function DateDual(pDate As Date) As Dual
      Return New Dual(pDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), pDate.ToOADate)
    End Function

#Region "Number formatting"

    ''' <summary>The engine's automatic format: whole numbers without decimals, others with up to ten.</summary>
    Public Shared Function FormatAuto(pNum As Double) As String
      If Double.IsNaN(pNum) Then Return "-"
      Return pNum.ToString("0.##########", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Formats a number by a qNumFormat (qType, qFmt, qDec, qThou, qnDec, qUseThou). Number
    ''' patterns such as "#,##0.00", "$#,##0", "0.0%" and date patterns such as "YYYY-MM-DD" are
    ''' served; anything else falls back to the automatic format.</summary>
    Public Shared Function FormatNumber(pNum As Double, pFormat As JObject) As String
      If Double.IsNaN(pNum) Then Return "-"
      If pFormat Is Nothing Then Return FormatAuto(pNum)
      Dim lType As String = If(CStr(pFormat("qType")), "U")
      Dim lPattern As String = If(CStr(pFormat("qFmt")), String.Empty).Split(";"c)(0)
      Dim lDecimalSeparator As String = If(CStr(pFormat("qDec")), ".")
      Dim lThousandsSeparator As String = If(CStr(pFormat("qThou")), ",")
      If lDecimalSeparator = String.Empty Then lDecimalSeparator = "."
      Select Case lType
        Case "D", "T", "TS", "IV"
          If lPattern = String.Empty Then Return FormatAuto(pNum)
          Dim lNetPattern As String = lPattern.Replace("YYYY", "yyyy").Replace("YY", "yy").Replace("DD", "dd").Replace("D", "d").Replace("hh", "HH").Replace("TT", "tt")
          Return Date.FromOADate(pNum).ToString(lNetPattern, CultureInfo.InvariantCulture)
        Case "U"
          Return FormatAuto(pNum)
      End Select
      If lPattern = String.Empty Then
        Dim lDecimals As Integer = If(pFormat("qnDec") Is Nothing, 2, CInt(pFormat("qnDec")))
        lPattern = If(CInt(If(pFormat("qUseThou"), 0)) <> 0, "#" & lThousandsSeparator & "##0", "0") & If(lDecimals > 0, lDecimalSeparator & New String("0"c, lDecimals), "")
      End If
      Dim lFirst As Integer = lPattern.IndexOfAny("#0".ToCharArray)
      If lFirst < 0 Then Return FormatAuto(pNum)
      Dim lLast As Integer = lPattern.LastIndexOfAny("#0".ToCharArray)
      Dim lPrefix As String = lPattern.Substring(0, lFirst)
      Dim lSuffix As String = lPattern.Substring(lLast + 1)
      Dim lCore As String = lPattern.Substring(lFirst, lLast - lFirst + 1)
      Dim lValue As Double = If(lSuffix.Contains("%") OrElse lPrefix.Contains("%"), pNum * 100, pNum)
      Dim lDecimalPosition As Integer = lCore.LastIndexOf(lDecimalSeparator)
      Dim lDecimalPart As String = If(lDecimalPosition >= 0, lCore.Substring(lDecimalPosition + lDecimalSeparator.Length), String.Empty)
      Dim lMinimumDecimals As Integer = lDecimalPart.Count(Function(c) c = "0"c)
      Dim lMaximumDecimals As Integer = lDecimalPart.Count(Function(c) c = "0"c OrElse c = "#"c)
      Dim lIntegerPart As String = If(lDecimalPosition >= 0, lCore.Substring(0, lDecimalPosition), lCore)
      Dim lGrouping As Boolean = lThousandsSeparator <> String.Empty AndAlso lIntegerPart.Contains(lThousandsSeparator)
      Dim lNetFormat As String = If(lGrouping, "#,##0", "0") & If(lMaximumDecimals > 0, "." & New String("0"c, lMinimumDecimals) & New String("#"c, lMaximumDecimals - lMinimumDecimals), "")
      Dim lText As String = Math.Abs(lValue).ToString(lNetFormat, CultureInfo.InvariantCulture)
      lText = lText.Replace(",", ChrW(1)).Replace(".", lDecimalSeparator).Replace(ChrW(1), lThousandsSeparator)
      Return If(lValue < 0 AndAlso lText.Any(Function(c) Char.IsDigit(c) AndAlso c <> "0"c), "-", "") & lPrefix & lText & lSuffix
    End Function

#End Region

  End Class

  ''' <summary>An engine error, answered as a JSON-RPC error with this code.</summary>
  Public Class EngineException
    Inherits Exception
    Public ReadOnly Property Code As Integer
    Public Sub New(pCode As Integer, pMessage As String)
      MyBase.New(pMessage)
      Code = pCode
    End Sub
  End Class

End Namespace
