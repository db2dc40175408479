' Provides the values that compiled expressions compute with. ExpressionValue holds a flattened
' list of items and gives it Visual Basic operators for comparison, arithmetic, concatenation,
' logic and conversion. ExpressionDataTable exposes a table through one-based row and column
' numbers, and Dual pairs a text with a number. Every comparison operator funnels into the shared
' CompareExpressionValues, which pairs items by position and folds the per-pair verdicts into one
' result or Undetermined. Arithmetic goes through PerformArithmeticCalculation, which returns
' Double.NaN for unsupported pairings. Mixed-type overloads wrap the plain operand in a new
' ExpressionValue and so follow the same rules.
Imports System.Collections.Generic
Imports System.Linq
Imports QuabeTor.Server.Data
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Execution

Namespace Compilers
  ''' <summary>
  ''' Acts as a container for the nested value types. The comparison helper and its enum stay
  ''' private here, yet the nested ExpressionValue operators can reach them because nested types may
  ''' use their outer class's private shared members.
  ''' </summary>
  Public Class ExpressionCompilerTypeProvider
    ''' <summary>
    ''' The four verdicts a comparison can reach. Equal takes the implicit value 0. Undetermined
    ''' means no consistent ordering exists, and it makes =, &lt;, &lt;=, &gt; and &gt;= all return
    ''' False.
    ''' </summary>
    Private Enum ExpressionValueComparisonResult As Byte
      Equal
      ''' <summary>
      ''' Returned for unequal item counts, for a pair of incomparable types, and for pairs whose
      ''' outcomes point in different directions.
      ''' </summary>
      Undetermined = 255
      Value1GreaterThanValue2 = 2
      Value2GreaterThanValue1 = 3
    End Enum
    ''' <summary>
    ''' Compares two values item by item and folds the per-item outcomes into a single verdict. It
    ''' is the one place that decides =, &lt;&gt;, &lt;, &lt;=, &gt; and &gt;=, and Contains uses it
    ''' too. Both arguments are read through their IEnumerable(Of Object) view, so any nesting has
    ''' already been flattened by Add.
    ''' </summary>
    Private Shared Function CompareExpressionValues(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As ExpressionValueComparisonResult
      Dim lCompareValue1 As Object = Nothing
      Dim lCompareValue2 As Object = Nothing
      Dim lValues1 As IEnumerable(Of Object) = Nothing
      Dim lValues2 As IEnumerable(Of Object) = Nothing
      ' Receives at most one verdict per item pair; a pair for which none of the equal, greater or
      ' smaller tests holds adds no entry and so counts toward no tally.
      Dim lCompareResults As New List(Of ExpressionValueComparisonResult)
      Dim lNrOfEqualValues As Integer = 0
      Dim lNrOfGreater1Values As Integer = 0
      Dim lNrOfGreater2Values As Integer = 0

      ' Reading the values through the generic interface gives access to LINQ's Count and to
      ' positional indexing of the items.
      lValues1 = pValue1
      lValues2 = pValue2

      ' Lists of different lengths cannot be ordered, so {1,2} against {1} is Undetermined before
      ' any item is examined.
      If lValues1.Count <> lValues2.Count Then
        Return ExpressionValueComparisonResult.Undetermined
      ElseIf (lValues1.Count = 0) AndAlso (lValues1.Count = 0) Then
        ' Two empty values count as equal without entering the loop.
        Return ExpressionValueComparisonResult.Equal
      End If

      For I As Integer = 0 To lValues1.Count - 1
        lCompareValue1 = lValues1(I)
        lCompareValue2 = lValues2(I)

        ' Check if any of the values is an enumerated value.
        ' If so, convert it to its underlaying datatype so it becomes
        ' comparable 
        If (lCompareValue1 IsNot Nothing) AndAlso (lCompareValue1.GetType.IsEnum) Then
          ' Enum members are reduced to their underlying integer type, so an Integer-based enum
          ' member with value 2 compared with the Integer 2 then has the same runtime type and
          ' takes the same-type branch as Equal.
          lCompareValue1 = Convert.ChangeType(lCompareValue1, lCompareValue1.GetType.GetEnumUnderlyingType)
        End If

        If (lCompareValue2 IsNot Nothing) AndAlso (lCompareValue2.GetType.IsEnum) Then
          lCompareValue2 = Convert.ChangeType(lCompareValue2, lCompareValue2.GetType.GetEnumUnderlyingType)
        End If

        ' Nothing sorts below every non-null value, and two Nothings are equal. This test comes
        ' before any GetType call, which a null value could not answer.
        If (lCompareValue1 Is Nothing) OrElse (lCompareValue2 Is Nothing) Then
          ' We consider a 'Nothing' value to be equal to another 'Nothing' value

          If (lCompareValue1 Is Nothing) AndAlso (lCompareValue2 Is Nothing) Then
            ' Both are Nothing, consider them to be the same
            lCompareResults.Add(ExpressionValueComparisonResult.Equal)
          End If

          If (lCompareValue1 Is Nothing) AndAlso (lCompareValue2 IsNot Nothing) Then
            ' The right operand is greater than left operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value2GreaterThanValue1)
          End If

          If (lCompareValue2 Is Nothing) AndAlso (lCompareValue1 IsNot Nothing) Then
            ' The left operand is greater than the right operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value1GreaterThanValue2)
          End If
        ElseIf (lCompareValue1.GetType Is lCompareValue2.GetType) Then
          ' Both datatypes are equal, compare them
          If lCompareValue1 = lCompareValue2 Then
            ' Both operands are equal
            lCompareResults.Add(ExpressionValueComparisonResult.Equal)
          End If

          ' Same runtime type on both sides: the Object variables go through Visual Basic's
          ' late-bound operators, so the comparison is the one that type normally has, with
          ' Strings compared as text and Integers as numbers. The three tests run separately, and
          ' a pair where none holds adds nothing.
          If lCompareValue1 > lCompareValue2 Then
            ' The left operand is greater than the right operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value1GreaterThanValue2)
          End If

          If lCompareValue1 < lCompareValue2 Then
            ' The right operand is greater than left operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value2GreaterThanValue1)
          End If
        ElseIf (TypeSupporter.IsOfNumericType(lCompareValue1)) AndAlso (DataSupporter.IsValidOleAutDateTime(CDbl(lCompareValue1))) AndAlso ((TypeOf lCompareValue2 Is Date)) Then
          ' Comparing a 'Date' with another datatype.
          ' If possible, convert the other datatype to a 'Date' datatype and perform the comparison
          If Date.FromOADate(CDbl(lCompareValue1)) = CDate(lCompareValue2) Then
            ' Both operands are equal
            lCompareResults.Add(ExpressionValueComparisonResult.Equal)
          End If

          ' A number on the left is read as an OLE Automation date when IsValidOleAutDateTime
          ' accepts it, the whole part counting days and the fraction the time of day, so 45.5
          ' means noon of day 45 on that scale. It is then ordered against the Date on the right.
          If Date.FromOADate(CDbl(lCompareValue1)) > CDate(lCompareValue2) Then
            ' The left operand is greater than the right operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value1GreaterThanValue2)
          End If

          If Date.FromOADate(CDbl(lCompareValue1)) < CDate(lCompareValue2) Then
            ' The right operand is greater than left operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value2GreaterThanValue1)
          End If
        ElseIf ((TypeOf lCompareValue1 Is Date)) AndAlso (TypeSupporter.IsOfNumericType(lCompareValue2)) AndAlso (DataSupporter.IsValidOleAutDateTime(CDbl(lCompareValue2))) Then
          ' Comparing a 'Date' with another datatype.
          ' If possible, convert the other datatype to a 'Date' datatype and perform the comparison
          If CDate(lCompareValue1) = Date.FromOADate(CDbl(lCompareValue2)) Then
            ' Both operands are equal
            lCompareResults.Add(ExpressionValueComparisonResult.Equal)
          End If

          ' Mirror of the branch above with the Date on the left. Because the same-type branch
          ' runs first, this pairing only applies when one side is a Date and the other a number.
          If CDate(lCompareValue1) > Date.FromOADate(CDbl(lCompareValue2)) Then
            ' The left operand is greater than the right operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value1GreaterThanValue2)
          End If

          If CDate(lCompareValue1) < Date.FromOADate(CDbl(lCompareValue2)) Then
            ' The right operand is greater than left operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value2GreaterThanValue1)
          End If
        ElseIf (TypeSupporter.IsOfNumericType(lCompareValue1)) AndAlso (TypeSupporter.IsOfNumericType(lCompareValue2)) Then
          ' Comparing a 'Numeric' with another datatype.
          ' If possible, convert the other datatype to a 'Numeric' datatype and perform the comparison

          If Convert.ToDouble(lCompareValue1) = Convert.ToDouble(lCompareValue2) Then
            ' Both operands are equal
            lCompareResults.Add(ExpressionValueComparisonResult.Equal)
          End If

          ' Two numbers of different runtime types, such as Integer 3 and Double 3.0, are widened
          ' to Double and compare as equal. This branch comes after the Date pairings, so a number
          ' inside the OLE Automation range next to a Date never reaches it.
          If Convert.ToDouble(lCompareValue1) > Convert.ToDouble(lCompareValue2) Then
            ' The left operand is greater than the right operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value1GreaterThanValue2)
          End If

          If Convert.ToDouble(lCompareValue1) < Convert.ToDouble(lCompareValue2) Then
            ' The right operand is greater than left operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value2GreaterThanValue1)
          End If
        ElseIf (TypeOf lCompareValue1 Is String) Then
          ' Left operand is 'String', so convert right operand to String too 
          If (DirectCast(lCompareValue1, String) = lCompareValue2.ToString) Then
            ' Both operands are equal
            lCompareResults.Add(ExpressionValueComparisonResult.Equal)
          End If

          ' Only reached when no earlier pairing applied. The right value is turned into text with
          ' ToString and both are ordered as strings, so ordering follows characters rather than
          ' magnitude, with "9" sorting after "10".
          If (DirectCast(lCompareValue1, String) > lCompareValue2.ToString) Then
            ' The left operand is greater than the right operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value1GreaterThanValue2)
          End If

          If (DirectCast(lCompareValue1, String) < lCompareValue2.ToString) Then
            ' The right operand is greater than left operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value2GreaterThanValue1)
          End If
        ElseIf (TypeOf lCompareValue2 Is String) Then
          ' Right operand is 'String', so convert left operand to String too 
          If (lCompareValue1.ToString = DirectCast(lCompareValue2, String)) Then
            ' Both operands are equal
            lCompareResults.Add(ExpressionValueComparisonResult.Equal)
          End If

          ' Mirror of the branch above for a String on the right; the left value's ToString is
          ' compared with it as text.
          If (lCompareValue1.ToString > DirectCast(lCompareValue2, String)) Then
            ' The left operand is greater than the right operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value1GreaterThanValue2)
          End If

          If (lCompareValue1.ToString < DirectCast(lCompareValue2, String)) Then
            ' The right operand is greater than left operand
            lCompareResults.Add(ExpressionValueComparisonResult.Value2GreaterThanValue1)
          End If
        Else
          ' Any other mix of types leaves the loop at once and makes the whole comparison
          ' Undetermined, whatever verdicts earlier pairs already produced.
          Return ExpressionValueComparisonResult.Undetermined
        End If
      Next I

      ' Count how many Values of the 2 ExpressionValue' objects were equal, greater or smaller
      For Each lValue As ExpressionValueComparisonResult In lCompareResults
        ' Tally the collected verdicts. Entries are only ever Equal or one of the two greater-than
        ' values, so Undetermined never appears in this list.
        Select Case lValue
          Case ExpressionValueComparisonResult.Equal
            lNrOfEqualValues += 1
          Case ExpressionValueComparisonResult.Value1GreaterThanValue2
            lNrOfGreater1Values += 1
          Case ExpressionValueComparisonResult.Value2GreaterThanValue1
            lNrOfGreater2Values += 1
        End Select
      Next

      ' A direction wins only if every recorded pair agreed on it and no pair was equal. For
      ' example {2,5} against {1,3} gives Value1GreaterThanValue2, but {1,5} against {1,3} has one
      ' equal and one greater pair and ends in the Undetermined branch.
      If (lNrOfEqualValues = 0) AndAlso (lNrOfGreater1Values > 0) AndAlso (lNrOfGreater2Values = 0) Then
        ' All ExpressionValue.Values from the left operand were greater than all ExpressionValue' Values from right operand 
        Return ExpressionValueComparisonResult.Value1GreaterThanValue2
      ElseIf (lNrOfEqualValues = 0) AndAlso (lNrOfGreater1Values = 0) AndAlso (lNrOfGreater2Values > 0) Then
        ' All ExpressionValue.Values from the right operand were greater than all ExpressionValue' Values from left operand 
        Return ExpressionValueComparisonResult.Value2GreaterThanValue1
      ElseIf (lNrOfGreater1Values > 0) OrElse (lNrOfGreater2Values > 0) Then
        ' Both operands are unequal or undetermined
        Return ExpressionValueComparisonResult.Undetermined
      Else
        ' We consider the 2 ExpressionValue' objects to be equal
        Return ExpressionValueComparisonResult.Equal
      End If
    End Function
    ''' <summary>
    ''' Holds an ordered list of items that acts as a scalar when it has one item and as a list
    ''' otherwise; most scalar members read only the first item. Add flattens nested
    ''' ExpressionValues and non-string collections, so values built through the constructor or Add
    ''' hold no nested enumerables other than strings.
    ''' </summary>
    Public Class ExpressionValue
      Implements System.Collections.IEnumerable
      Implements System.Collections.Generic.IEnumerable(Of Object)
      ''' <summary>
      ''' Reads or replaces an item by zero-based position without any flattening, so assigning an
      ''' array here stores the whole array as one item.
      ''' </summary>
      Default Public Property Item(pIndex As Integer) As Object
        Get
          Return Me.Items(pIndex)
        End Get
        Set(value As Object)
          Me.Items(pIndex) = value
        End Set
      End Property
      ''' <summary>
      ''' Backing list for every member. It is created with the instance, and afterwards only its
      ''' contents change.
      ''' </summary>
      Private ReadOnly Property Items As New List(Of Object)
      ''' <summary>
      ''' Each argument goes through Add. A single reference-type array such as String() is passed
      ''' as the ParamArray itself, while a value-type array such as Integer() arrives as one
      ''' element. Add flattens both, so either way each array element becomes its own item.
      ''' </summary>
      Public Sub New(ParamArray pValues() As Object)
        For Each lValue As Object In pValues
          Add(lValue)
        Next
      End Sub
      ''' <summary>
      ''' Counts every item, Nothing items included, whereas IsNothing looks only at the first item.
      ''' </summary>
      Public Function GetCount() As Integer
        Return Me.Items.Count
      End Function
      ''' <summary>
      ''' Returns the first item, or Nothing when the value is empty or its first item is Nothing.
      ''' Extra items are ignored, so {4,5} yields 4.
      ''' </summary>
      Public Function GetScalar() As Object
        If Me.IsNothing Then
          Return Nothing
        Else
          Return Me.Items.First
        End If
      End Function
      ''' <summary>
      ''' Strict counterpart to GetScalar: it insists on exactly one item and throws for empty or
      ''' multi-item values instead of picking the first.
      ''' </summary>
      Public ReadOnly Property Value As Object
        Get
          If Me.Items.Count <> 1 Then
            Throw New Exception(String.Format(".Value is only expected to be called when there is a single item but found {0}", Me.Items.Count))
          End If
          Return Me.Items.Single
        End Get
      End Property
      ''' <returns>The value as <typeparamref name="T"/> or its default value if the value is empty.</returns>
      Friend Function GetScalarAs(Of T)() As T
        ' Empty values short-circuit to Nothing, which in Visual Basic is T's default: 0 for
        ' Integer, False for Boolean, and a null reference for String.
        If Me.IsNothing Then
          Return Nothing
        Else
          ' Otherwise the first item is converted by DataSupporter.ConvertTo to the requested
          ' type, and the result is cast to T.
          Return CType(DataSupporter.ConvertTo(GetScalar, GetType(T)), T)
        End If
      End Function
      ''' <summary>
      ''' A value counts as nothing when it has no items or when its first item is Nothing. Later
      ''' items are not inspected, so {Nothing, 5} is treated as nothing.
      ''' </summary>
      Public Function IsNothing() As Boolean
        If Me.Items.Count = 0 Then
          Return True
        End If

        Return (Me.Items.First Is Nothing)
      End Function
      ''' <summary>
      ''' Flattens as it adds. The items of another ExpressionValue are copied in directly, other
      ''' enumerables are walked recursively through Add, and anything else, strings included,
      ''' becomes a single item. Adding an Object array holding 1 and an array {2,3} therefore
      ''' yields the items 1, 2 and 3.
      ''' </summary>
      Public Sub Add(pValue As Object)
        If (TypeOf pValue Is ExpressionValue) Then
          ' Adding an ExpressionValue to the current ExpressionValue
          For Each lValue As Object In CType(pValue, ExpressionValue)
            ' The source's items were flattened when it was built, so they are appended directly
            ' without running Add again.
            Me.Items.Add(lValue)
          Next
        ElseIf (TypeOf pValue Is IEnumerable) AndAlso (Not TypeOf pValue Is String) Then
          ' Add each entry in the specified IEnumerable
          For Each lValue As Object In CType(pValue, System.Collections.IEnumerable)
            ' Strings are kept out of this branch because a String enumerates as Chars and would
            ' otherwise be split into single characters. Nested enumerables recurse through Add.
            Me.Add(lValue)
          Next
        Else
          Items.Add(pValue)
        End If
      End Sub
      ''' <summary>
      ''' Wraps the argument, and each item in turn, in a single-item ExpressionValue and compares
      ''' them with CompareExpressionValues. Matching therefore follows the comparison rules:
      ''' Integer 3 matches Double 3.0, and an enum member matches its number. The result is a
      ''' Boolean returned as Object, and a multi-item argument never matches because the counts
      ''' must agree.
      ''' </summary>
      Public Function Contains(pValue As Object) As Object
        Dim lExpressionValue As New ExpressionValue(pValue)

        For Each lValue As Object In Me.Items
          If CompareExpressionValues(New ExpressionValue(lValue), lExpressionValue) = ExpressionValueComparisonResult.Equal Then
            Return True
          End If
        Next

        Return False
      End Function
      ''' <summary>
      ''' Substring test on the first item's text only. It is ordinal and case-sensitive, as
      ''' String.Contains is, and an empty value gives False.
      ''' </summary>
      Public Function ContainsText(pValue As String) As Boolean
        If Me.IsNothing Then
          Return False
        End If

        Return Me.GetScalarAs(Of String).Contains(pValue)
      End Function
      ''' <summary>
      ''' Unlike ContainsText, this checks every item, converting each one to text separately, and
      ''' returns True at the first item whose text contains pValue.
      ''' </summary>
      Public Function ContainsAnyText(pValue As String) As Boolean
        If Me.IsNothing Then
          Return False
        End If

        For Each lValue As Object In Me
          Dim lExpressionValue As New ExpressionValue(lValue)

          ' The Nothing check comes first because a wrapped Nothing makes GetScalarAs return
          ' Nothing, on which Contains could not be called. AndAlso skips that call.
          If (lValue IsNot Nothing) AndAlso lExpressionValue.GetScalarAs(Of String).Contains(pValue) Then
            Return True
          End If
        Next

        Return False
      End Function
      ''' <summary>
      ''' True only for exactly one non-null item whose runtime type is DateTime; multi-item values
      ''' are never treated as a date.
      ''' </summary>
      Public Function IsDateTime() As Boolean
        If Me.IsNothing Then
          Return False
        End If

        If Me.Items.Count > 1 Then
          Return False
        End If

        If TypeOf Me.Items.First Is System.DateTime Then
          Return True
        End If

        Return False
      End Function
      ''' <summary>
      ''' Same single-item rule as IsDateTime, with the numeric test left to
      ''' TypeSupporter.IsOfNumericType. Mod relies on this to accept or reject its operands.
      ''' </summary>
      Public Function IsNumeric() As Boolean
        If Me.IsNothing Then
          Return False
        ElseIf Me.Items.Count > 1 Then
          Return False
        End If

        Return TypeSupporter.IsOfNumericType(Me.Items.First)
      End Function
      ''' <summary>
      ''' Same single-item rule, matching only a TimeSpan item.
      ''' </summary>
      Public Function IsTimeSpan() As Boolean
        If Me.IsNothing Then
          Return False
        End If

        If Me.Items.Count > 1 Then
          Return False
        End If

        If TypeOf Me.Items.First Is System.TimeSpan Then
          Return True
        End If

        Return False
      End Function
      ''' <summary>
      ''' Computes +, -, * or / on the first items of two single-item values and returns the result
      ''' as a new single-item value. The pair of runtime types chooses the branch: date and
      ''' time-span pairings get calendar arithmetic, while numbers and numeric strings are computed
      ''' as Double. Every unsupported pairing or operator falls through to Double.NaN rather than
      ''' throwing.
      ''' </summary>
      Private Shared Function PerformArithmeticCalculation(pValue1 As ExpressionValue, pValue2 As ExpressionValue, pOperator As ArithmeticOperator) As ExpressionValue
        Dim lOperand1 As Object = Nothing
        Dim lOperand2 As Object = Nothing
        ' Starting values only. TryParse overwrites them, and a branch uses them only after its
        ' parse has succeeded.
        Dim lDecimalValue1 As Decimal = Decimal.MinValue
        Dim lDecimalValue2 As Decimal = Decimal.MinValue

        ' Check if the ExpressionValue objects are empty or contain more than 1 value.
        If (pValue1.IsNothing) AndAlso (pValue2.IsNothing) Then
          ' Two empty operands give NaN, and so does an operand with more than one item, since
          ' only scalars are combined.
          Return New ExpressionValue(Double.NaN)
        ElseIf (pValue1.GetCount > 1) OrElse (pValue2.GetCount > 1) Then
          Return New ExpressionValue(Double.NaN)
        End If

        ' From here on only the first items are used. A single empty operand yields Nothing here
        ' and is left to the type tests below.
        lOperand1 = pValue1.GetScalar
        lOperand2 = pValue2.GetScalar

        If (TypeOf lOperand1 Is DateTime) AndAlso (TypeOf lOperand2 Is DateTime) Then
          ' Allow calculations with 2 'Date' operands
          Select Case pOperator
            ' Date minus Date yields a TimeSpan: noon minus 06:00 on the same day gives 6 hours.
            ' Every other operator on two dates gives NaN.
            Case ArithmeticOperator.Minus
              ' Subtract 2 dates, a new timespan should be returned
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Date)(lOperand1).Subtract(DataSupporter.ConvertTo(Of Date)(lOperand2)))
            Case Else
              ' Other arithmetic operators are not considered to be valid when 2 'Date' values are involved
              ' Return a  'Not a number' value
              Return New ExpressionValue(Double.NaN)
          End Select
        ElseIf (TypeOf lOperand1 Is DateTime) AndAlso (TypeSupporter.IsOfNumericType(lOperand2)) Then
          ' Allow calculations with a 'Date' operand and a numeric operand 
          Select Case pOperator
            ' A number next to a Date counts days, fractions included, so adding 1.5 moves the
            ' date forward by 36 hours.
            Case ArithmeticOperator.Plus
              ' Add the specified amount od days to the current date
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Date)(lOperand1).AddDays(DataSupporter.ConvertTo(Of Double)(lOperand2)))
            ' Subtraction adds the negated day count, so Date minus 2 moves the date two days
            ' back.
            Case ArithmeticOperator.Minus
              ' Substract the specified amount od days from the current date
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Date)(lOperand1).AddDays(-1 * DataSupporter.ConvertTo(Of Double)(lOperand2)))
            Case Else
              ' Other arithmetic operators when one 'Date' value and one numeric value are involved are not considered to be valid
              ' Return a  'Not a number' value
              Return New ExpressionValue(Double.NaN)
          End Select
        ElseIf (TypeSupporter.IsOfNumericType(lOperand1)) AndAlso (TypeOf lOperand2 Is DateTime) Then
          ' Allow calculations with a numeric operand and a 'Date' operand 
          Select Case pOperator
            ' With the number on the left only addition is accepted, giving the same result as
            ' Date plus number. Subtraction and the other operators fall to NaN.
            Case ArithmeticOperator.Plus
              ' Add the specified amount od days to the current date
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Date)(lOperand2).AddDays(DataSupporter.ConvertTo(Of Double)(lOperand1)))
            Case Else
              ' Other arithmetic operators when one 'Date' value and one numeric value are involved are not considered to be valid
              ' Return a  'Not a number' value
              Return New ExpressionValue(Double.NaN)
          End Select
        ElseIf (TypeOf lOperand1 Is TimeSpan) AndAlso (TypeOf lOperand2 Is TimeSpan) Then
          ' Timespan calculations with 2 timespan operands
          Select Case pOperator
            ' Two TimeSpans can be added or subtracted, so 1:30 plus 0:45 gives 2:15.
            ' Multiplication and division give NaN.
            Case ArithmeticOperator.Plus
              Return New ExpressionValue(DataSupporter.ConvertTo(Of TimeSpan)(lOperand1).Add(DataSupporter.ConvertTo(Of TimeSpan)(lOperand2)))
            Case ArithmeticOperator.Minus
              Return New ExpressionValue(DataSupporter.ConvertTo(Of TimeSpan)(lOperand1).Subtract(DataSupporter.ConvertTo(Of TimeSpan)(lOperand2)))
            Case Else
              Return New ExpressionValue(Double.NaN)
          End Select
        ElseIf (TypeOf lOperand1 Is DateTime) AndAlso (TypeOf lOperand2 Is TimeSpan) Then
          ' Timespan calculations with 1 datetime operand and 1 timespan   
          Select Case pOperator
            ' A TimeSpan shifts a DateTime by its length, forward for Plus and back for Minus.
            Case ArithmeticOperator.Plus
              Return New ExpressionValue(DataSupporter.ConvertTo(Of DateTime)(lOperand1).Add(DataSupporter.ConvertTo(Of TimeSpan)(lOperand2)))
            Case ArithmeticOperator.Minus
              Return New ExpressionValue(DataSupporter.ConvertTo(Of DateTime)(lOperand1).Subtract(DataSupporter.ConvertTo(Of TimeSpan)(lOperand2)))
            Case Else
              Return New ExpressionValue(Double.NaN)
          End Select
        ElseIf (TypeOf lOperand1 Is TimeSpan) AndAlso (TypeOf lOperand2 Is DateTime) Then
          ' Timespan calculations with a timespan operand and a 'Date' operand 
          Select Case pOperator
            ' TimeSpan plus DateTime is reordered into DateTime.Add; TimeSpan minus DateTime gives
            ' NaN.
            Case ArithmeticOperator.Plus
              Return New ExpressionValue(DataSupporter.ConvertTo(Of DateTime)(lOperand2).Add(DataSupporter.ConvertTo(Of TimeSpan)(lOperand1)))
            Case Else
              Return New ExpressionValue(Double.NaN)
          End Select
        ElseIf (TypeSupporter.IsOfNumericType(lOperand1)) AndAlso (TypeSupporter.IsOfNumericType(lOperand2)) Then
          ' Calculations with 2 numeric operands
          Select Case pOperator
            ' Both operands are converted to Double by DataSupporter.ConvertTo, so an Integer and
            ' a Decimal combine as doubles and 7 / 2 gives 3.5 rather than an integer quotient. An
            ' operator without a Case here leaves the Select and reaches the NaN return at the
            ' end.
            Case ArithmeticOperator.Plus
              ' Add one number to another
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lOperand1) + DataSupporter.ConvertTo(Of Double)(lOperand2))
            Case ArithmeticOperator.Minus
              ' Subtract one number from another
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lOperand1) - DataSupporter.ConvertTo(Of Double)(lOperand2))
            Case ArithmeticOperator.Multiply
              ' Multiply one numeric operand with another 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lOperand1) * DataSupporter.ConvertTo(Of Double)(lOperand2))
            ' Division follows Double rules, so dividing by zero yields infinity or NaN instead of
            ' raising an exception.
            Case ArithmeticOperator.DivideBy
              ' Divide one numeric operand with another 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lOperand1) / DataSupporter.ConvertTo(Of Double)(lOperand2))
          End Select
        ElseIf (TypeSupporter.IsOfNumericType(lOperand1)) AndAlso (TypeOf lOperand2 Is String) AndAlso (Decimal.TryParse(lOperand2.ToString, lDecimalValue1)) Then
          ' Calculations with a numeric operand and a string operand holding a numeric value
          Select Case pOperator
            ' The string is parsed with Decimal.TryParse under the current culture, and the branch
            ' is taken only if that succeeds. Where the culture uses a point as decimal separator,
            ' 2 + "3.5" gives 5.5. A text that does not parse falls through to NaN.
            Case ArithmeticOperator.Plus
              ' Add a string to a numeric operand 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lOperand1) + DataSupporter.ConvertTo(Of Double)(lDecimalValue1))
            Case ArithmeticOperator.Minus
              ' Substract a string from a numeric operand 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lOperand1) - DataSupporter.ConvertTo(Of Double)(lDecimalValue1))
            Case ArithmeticOperator.Multiply
              ' Multiply a numeric operand with a string 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lOperand1) * DataSupporter.ConvertTo(Of Double)(lDecimalValue1))
            Case ArithmeticOperator.DivideBy
              ' Divide a numeric operand with a string 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lOperand1) / DataSupporter.ConvertTo(Of Double)(lDecimalValue1))
          End Select
        ElseIf (TypeSupporter.IsOfNumericType(lOperand2)) AndAlso (TypeOf lOperand1 Is String) AndAlso (Decimal.TryParse(lOperand1.ToString, lDecimalValue1)) Then
          ' Calculations with a string operand holding a numeric value and a numeric operand
          Select Case pOperator
            ' Mirror of the branch above with the string on the left; its parsed number is again
            ' held in lDecimalValue1.
            Case ArithmeticOperator.Plus
              ' Add a numeric value to a string operand 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lDecimalValue1) + DataSupporter.ConvertTo(Of Double)(lOperand2))
            Case ArithmeticOperator.Minus
              ' Substract a numeric value from a string operand 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lDecimalValue1) - DataSupporter.ConvertTo(Of Double)(lOperand2))
            Case ArithmeticOperator.Multiply
              ' Multiply a string operand with a numeric value 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lDecimalValue1) * DataSupporter.ConvertTo(Of Double)(lOperand2))
            Case ArithmeticOperator.DivideBy
              ' Divide a string operand with a numeric value 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lDecimalValue1) / DataSupporter.ConvertTo(Of Double)(lOperand2))
          End Select
        ElseIf (TypeOf lOperand1 Is String) AndAlso (TypeOf lOperand2 Is String) AndAlso (Decimal.TryParse(lOperand1, lDecimalValue1)) AndAlso (Decimal.TryParse(lOperand2, lDecimalValue2)) Then
          ' Calculations with 2 string operands holding numeric values
          Select Case pOperator
            ' Both strings must parse as decimals, so "4" * "2.5" gives 10 in a culture that uses
            ' a point. Strings that do not both parse are not concatenated here; they give NaN.
            Case ArithmeticOperator.Plus
              ' Add a string value to a string operand 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lDecimalValue1) + DataSupporter.ConvertTo(Of Double)(lDecimalValue2))
            Case ArithmeticOperator.Minus
              ' Substract a string value from a string operand 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lDecimalValue1) - DataSupporter.ConvertTo(Of Double)(lDecimalValue2))
            Case ArithmeticOperator.Multiply
              ' Multiply a string operand with a string value 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lDecimalValue1) * DataSupporter.ConvertTo(Of Double)(lDecimalValue2))
            Case ArithmeticOperator.DivideBy
              ' Divide a string operand with a string value 
              Return New ExpressionValue(DataSupporter.ConvertTo(Of Double)(lDecimalValue1) / DataSupporter.ConvertTo(Of Double)(lDecimalValue2))
          End Select
        End If

        ' No valid combination of operators, a calculation is not possible
        ' Return a 'Not a number' value
        Return New ExpressionValue(Double.NaN)
      End Function
      ''' <summary>
      ''' Splits the first item's text on the separator's first item converted to text. A Nothing
      ''' separator or an empty value gives an empty array instead of an exception.
      ''' </summary>
      Public Function Split(pSeparator As Object) As String()
        If pSeparator Is Nothing Then Return New String() {}
        If Me.IsNothing Then Return New String() {}

        Return Me.GetScalarAs(Of String).Split(New ExpressionValue(pSeparator).GetScalarAs(Of String))
      End Function
      ''' <summary>
      ''' ToArray copies the items into a new array for the ObjectList, so later changes to this
      ''' value's list leave that array untouched.
      ''' </summary>
      Friend Function ToObjectList() As ObjectList
        Return New ObjectList(Me.Items.ToArray)
      End Function
      ''' <summary>
      ''' Text form of the first item only, with Nothing shown as an empty string; a multi-item
      ''' value such as {1,2} prints as "1".
      ''' </summary>
      Public Overrides Function ToString() As String
        ' Just convert the values back to a String
        Dim lValue As Object = Nothing

        lValue = GetScalar()

        If lValue Is Nothing Then
          Return String.Empty
        Else
          Return lValue.ToString
        End If
      End Function
      ''' <summary>
      ''' Non-generic enumerator over the items. The explicit interface implementations below return
      ''' enumerators over the same list, so For Each over either interface sees the same items in
      ''' the same order.
      ''' </summary>
      Friend Function GetEnumerator() As System.Collections.IEnumerator
        Return Me.Items.GetEnumerator
      End Function
      Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
      End Function
      ''' <summary>
      ''' Generic enumerator used by LINQ calls such as Count and indexing on the value, which
      ''' CompareExpressionValues relies on.
      ''' </summary>
      Private Function GetEnumerator2() As System.Collections.Generic.IEnumerator(Of Object) Implements System.Collections.Generic.IEnumerable(Of Object).GetEnumerator
        Return Me.Items.GetEnumerator
      End Function
      ''' <summary>
      ''' Equality holds only when CompareExpressionValues returns Equal, so different counts,
      ''' incomparable types and mixed outcomes all make = False.
      ''' </summary>
      Public Shared Operator =(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As Boolean
        Dim lCompareResult As ExpressionValueComparisonResult

        lCompareResult = CompareExpressionValues(pValue1, pValue2)
        If lCompareResult = ExpressionValueComparisonResult.Equal Then
          Return True
        Else
          Return False
        End If
      End Operator
      ''' <summary>
      ''' The mixed-type overloads wrap the plain operand in a single-item ExpressionValue and reuse
      ''' the ExpressionValue operator, so value = 3 behaves exactly like value = New
      ''' ExpressionValue(3).
      ''' </summary>
      Public Shared Operator =(pValue1 As ExpressionValue, pValue2 As Boolean) As Boolean
        Return (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator =(pValue1 As Boolean, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator =(pValue1 As ExpressionValue, pValue2 As Byte) As Boolean
        Return (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator =(pValue1 As Byte, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator =(pValue1 As ExpressionValue, pValue2 As Short) As Boolean
        Return (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator =(pValue1 As Short, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator =(pValue1 As ExpressionValue, pValue2 As Integer) As Boolean
        Return (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator =(pValue1 As Integer, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator =(pValue1 As ExpressionValue, pValue2 As Long) As Boolean
        Return (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator =(pValue1 As Long, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator =(pValue1 As ExpressionValue, pValue2 As Single) As Boolean
        Return (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator =(pValue1 As Single, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator =(pValue1 As ExpressionValue, pValue2 As Double) As Boolean
        Return (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator =(pValue1 As Double, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator =(pValue1 As ExpressionValue, pValue2 As Decimal) As Boolean
        Return (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator =(pValue1 As Decimal, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator =(pValue1 As ExpressionValue, pValue2 As DateTime) As Boolean
        Return (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator =(pValue1 As DateTime, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator =(pValue1 As ExpressionValue, pValue2 As String) As Boolean
        Return (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator =(pValue1 As String, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) = pValue2)
      End Operator

      ''' <summary>
      ''' Defined as the negation of =, so &lt;&gt; is True for Undetermined results too: {1,2}
      ''' &lt;&gt; {1} is True even though neither &lt; nor &gt; holds.
      ''' </summary>
      Public Shared Operator <>(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As Boolean
        Return Not (pValue1 = pValue2)
      End Operator
      Public Shared Operator <>(pValue1 As ExpressionValue, pValue2 As Boolean) As Boolean
        Return Not (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <>(pValue1 As Boolean, pValue2 As ExpressionValue) As Boolean
        Return Not (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator <>(pValue1 As ExpressionValue, pValue2 As Byte) As Boolean
        Return Not (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <>(pValue1 As Byte, pValue2 As ExpressionValue) As Boolean
        Return Not (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator <>(pValue1 As ExpressionValue, pValue2 As Short) As Boolean
        Return Not (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <>(pValue1 As Short, pValue2 As ExpressionValue) As Boolean
        Return Not (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator <>(pValue1 As ExpressionValue, pValue2 As Integer) As Boolean
        Return Not (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <>(pValue1 As Integer, pValue2 As ExpressionValue) As Boolean
        Return Not (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator <>(pValue1 As ExpressionValue, pValue2 As Long) As Boolean
        Return Not (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <>(pValue1 As Long, pValue2 As ExpressionValue) As Boolean
        Return Not (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator <>(pValue1 As ExpressionValue, pValue2 As Single) As Boolean
        Return Not (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <>(pValue1 As Single, pValue2 As ExpressionValue) As Boolean
        Return Not (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator <>(pValue1 As ExpressionValue, pValue2 As Double) As Boolean
        Return Not (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <>(pValue1 As Double, pValue2 As ExpressionValue) As Boolean
        Return Not (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator <>(pValue1 As ExpressionValue, pValue2 As Decimal) As Boolean
        Return Not (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <>(pValue1 As Decimal, pValue2 As ExpressionValue) As Boolean
        Return Not (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator <>(pValue1 As ExpressionValue, pValue2 As DateTime) As Boolean
        Return Not (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <>(pValue1 As DateTime, pValue2 As ExpressionValue) As Boolean
        Return Not (New ExpressionValue(pValue1) = pValue2)
      End Operator
      Public Shared Operator <>(pValue1 As ExpressionValue, pValue2 As String) As Boolean
        Return Not (pValue1 = New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <>(pValue1 As String, pValue2 As ExpressionValue) As Boolean
        Return Not (New ExpressionValue(pValue1) = pValue2)
      End Operator

      ''' <summary>
      ''' &lt; is True only for Value2GreaterThanValue1. Like the other ordering operators it gives
      ''' False for Undetermined, so for incomparable values both &lt; and &gt;= are False.
      ''' </summary>
      Public Shared Operator <(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As Boolean
        Dim lCompareResult As ExpressionValueComparisonResult

        lCompareResult = CompareExpressionValues(pValue1, pValue2)
        If lCompareResult = ExpressionValueComparisonResult.Value2GreaterThanValue1 Then
          Return True
        Else
          Return False
        End If
      End Operator
      Public Shared Operator <(pValue1 As ExpressionValue, pValue2 As Boolean) As Boolean
        Return (pValue1 < New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <(pValue1 As Boolean, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) < pValue2)
      End Operator
      Public Shared Operator <(pValue1 As ExpressionValue, pValue2 As Byte) As Boolean
        Return (pValue1 < New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <(pValue1 As Byte, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) < pValue2)
      End Operator
      Public Shared Operator <(pValue1 As ExpressionValue, pValue2 As Short) As Boolean
        Return (pValue1 < New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <(pValue1 As Short, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) < pValue2)
      End Operator
      Public Shared Operator <(pValue1 As ExpressionValue, pValue2 As Integer) As Boolean
        Return (pValue1 < New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <(pValue1 As Integer, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) < pValue2)
      End Operator
      Public Shared Operator <(pValue1 As ExpressionValue, pValue2 As Long) As Boolean
        Return (pValue1 < New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <(pValue1 As Long, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) < pValue2)
      End Operator
      Public Shared Operator <(pValue1 As ExpressionValue, pValue2 As Single) As Boolean
        Return (pValue1 < New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <(pValue1 As Single, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) < pValue2)
      End Operator
      Public Shared Operator <(pValue1 As ExpressionValue, pValue2 As Double) As Boolean
        Return (pValue1 < New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <(pValue1 As Double, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) < pValue2)
      End Operator
      Public Shared Operator <(pValue1 As ExpressionValue, pValue2 As Decimal) As Boolean
        Return (pValue1 < New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <(pValue1 As Decimal, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) < pValue2)
      End Operator
      Public Shared Operator <(pValue1 As ExpressionValue, pValue2 As DateTime) As Boolean
        Return (pValue1 < New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <(pValue1 As DateTime, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) < pValue2)
      End Operator
      Public Shared Operator <(pValue1 As ExpressionValue, pValue2 As String) As Boolean
        Return (pValue1 < New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <(pValue1 As String, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) < pValue2)
      End Operator

      ''' <summary>
      ''' &lt;= accepts Equal or Value2GreaterThanValue1. It is not derived from &gt;, so it is also
      ''' False for Undetermined: {1,5} &lt;= {1,3} and {1,5} &gt; {1,3} are both False.
      ''' </summary>
      Public Shared Operator <=(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As Boolean
        Dim lCompareResult As ExpressionValueComparisonResult

        lCompareResult = CompareExpressionValues(pValue1, pValue2)
        If (lCompareResult = ExpressionValueComparisonResult.Equal) OrElse (lCompareResult = ExpressionValueComparisonResult.Value2GreaterThanValue1) Then
          Return True
        Else
          Return False
        End If
      End Operator
      Public Shared Operator <=(pValue1 As ExpressionValue, pValue2 As Boolean) As Boolean
        Return (pValue1 <= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <=(pValue1 As Boolean, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) <= pValue2)
      End Operator
      Public Shared Operator <=(pValue1 As ExpressionValue, pValue2 As Byte) As Boolean
        Return (pValue1 <= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <=(pValue1 As Byte, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) <= pValue2)
      End Operator
      Public Shared Operator <=(pValue1 As ExpressionValue, pValue2 As Short) As Boolean
        Return (pValue1 <= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <=(pValue1 As Short, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) <= pValue2)
      End Operator
      Public Shared Operator <=(pValue1 As ExpressionValue, pValue2 As Integer) As Boolean
        Return (pValue1 <= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <=(pValue1 As Integer, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) <= pValue2)
      End Operator
      Public Shared Operator <=(pValue1 As ExpressionValue, pValue2 As Long) As Boolean
        Return (pValue1 <= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <=(pValue1 As Long, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) <= pValue2)
      End Operator
      Public Shared Operator <=(pValue1 As ExpressionValue, pValue2 As Single) As Boolean
        Return (pValue1 <= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <=(pValue1 As Single, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) <= pValue2)
      End Operator
      Public Shared Operator <=(pValue1 As ExpressionValue, pValue2 As Double) As Boolean
        Return (pValue1 <= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <=(pValue1 As Double, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) <= pValue2)
      End Operator
      Public Shared Operator <=(pValue1 As ExpressionValue, pValue2 As Decimal) As Boolean
        Return (pValue1 <= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <=(pValue1 As Decimal, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) <= pValue2)
      End Operator
      Public Shared Operator <=(pValue1 As ExpressionValue, pValue2 As DateTime) As Boolean
        Return (pValue1 <= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <=(pValue1 As DateTime, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) <= pValue2)
      End Operator
      Public Shared Operator <=(pValue1 As ExpressionValue, pValue2 As String) As Boolean
        Return (pValue1 <= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator <=(pValue1 As String, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) <= pValue2)
      End Operator

      ''' <summary>
      ''' &gt; is True only for Value1GreaterThanValue2.
      ''' </summary>
      Public Shared Operator >(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As Boolean
        Dim lCompareResult As ExpressionValueComparisonResult

        lCompareResult = CompareExpressionValues(pValue1, pValue2)
        If lCompareResult = ExpressionValueComparisonResult.Value1GreaterThanValue2 Then
          Return True
        Else
          Return False
        End If
      End Operator
      Public Shared Operator >(pValue1 As ExpressionValue, pValue2 As Boolean) As Boolean
        Return (pValue1 > New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >(pValue1 As Boolean, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) > pValue2)
      End Operator
      Public Shared Operator >(pValue1 As ExpressionValue, pValue2 As Byte) As Boolean
        Return (pValue1 > New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >(pValue1 As Byte, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) > pValue2)
      End Operator
      Public Shared Operator >(pValue1 As ExpressionValue, pValue2 As Short) As Boolean
        Return (pValue1 > New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >(pValue1 As Short, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) > pValue2)
      End Operator
      Public Shared Operator >(pValue1 As ExpressionValue, pValue2 As Integer) As Boolean
        Return (pValue1 > New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >(pValue1 As Integer, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) > pValue2)
      End Operator
      Public Shared Operator >(pValue1 As ExpressionValue, pValue2 As Long) As Boolean
        Return (pValue1 > New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >(pValue1 As Long, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) > pValue2)
      End Operator
      Public Shared Operator >(pValue1 As ExpressionValue, pValue2 As Single) As Boolean
        Return (pValue1 > New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >(pValue1 As Single, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) > pValue2)
      End Operator
      Public Shared Operator >(pValue1 As ExpressionValue, pValue2 As Double) As Boolean
        Return (pValue1 > New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >(pValue1 As Double, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) > pValue2)
      End Operator
      Public Shared Operator >(pValue1 As ExpressionValue, pValue2 As Decimal) As Boolean
        Return (pValue1 > New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >(pValue1 As Decimal, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) > pValue2)
      End Operator
      ''' <summary>
      ''' Declared with Date where the other operator families use DateTime; both names denote the
      ''' same type.
      ''' </summary>
      Public Shared Operator >(pValue1 As ExpressionValue, pValue2 As Date) As Boolean
        Return (pValue1 > New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >(pValue1 As Date, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) > pValue2)
      End Operator
      Public Shared Operator >(pValue1 As ExpressionValue, pValue2 As String) As Boolean
        Return (pValue1 > New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >(pValue1 As String, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) > pValue2)
      End Operator

      ''' <summary>
      ''' &gt;= accepts Equal or Value1GreaterThanValue2.
      ''' </summary>
      Public Shared Operator >=(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As Boolean
        Dim lCompareResult As ExpressionValueComparisonResult

        lCompareResult = CompareExpressionValues(pValue1, pValue2)
        If (lCompareResult = ExpressionValueComparisonResult.Equal) OrElse (lCompareResult = ExpressionValueComparisonResult.Value1GreaterThanValue2) Then
          Return True
        Else
          Return False
        End If
      End Operator
      Public Shared Operator >=(pValue1 As ExpressionValue, pValue2 As Boolean) As Boolean
        Return (pValue1 >= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >=(pValue1 As Boolean, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) >= pValue2)
      End Operator
      Public Shared Operator >=(pValue1 As ExpressionValue, pValue2 As Byte) As Boolean
        Return (pValue1 >= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >=(pValue1 As Byte, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) >= pValue2)
      End Operator
      Public Shared Operator >=(pValue1 As ExpressionValue, pValue2 As Short) As Boolean
        Return (pValue1 >= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >=(pValue1 As Short, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) >= pValue2)
      End Operator
      Public Shared Operator >=(pValue1 As ExpressionValue, pValue2 As Integer) As Boolean
        Return (pValue1 >= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >=(pValue1 As Integer, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) >= pValue2)
      End Operator
      Public Shared Operator >=(pValue1 As ExpressionValue, pValue2 As Long) As Boolean
        Return (pValue1 >= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >=(pValue1 As Long, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) >= pValue2)
      End Operator
      Public Shared Operator >=(pValue1 As ExpressionValue, pValue2 As Single) As Boolean
        Return (pValue1 >= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >=(pValue1 As Single, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) >= pValue2)
      End Operator
      Public Shared Operator >=(pValue1 As ExpressionValue, pValue2 As Double) As Boolean
        Return (pValue1 >= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >=(pValue1 As Double, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) >= pValue2)
      End Operator
      Public Shared Operator >=(pValue1 As ExpressionValue, pValue2 As Decimal) As Boolean
        Return (pValue1 >= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >=(pValue1 As Decimal, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) >= pValue2)
      End Operator
      Public Shared Operator >=(pValue1 As ExpressionValue, pValue2 As DateTime) As Boolean
        Return (pValue1 >= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >=(pValue1 As DateTime, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) >= pValue2)
      End Operator
      Public Shared Operator >=(pValue1 As ExpressionValue, pValue2 As String) As Boolean
        Return (pValue1 >= New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator >=(pValue1 As String, pValue2 As ExpressionValue) As Boolean
        Return (New ExpressionValue(pValue1) >= pValue2)
      End Operator

      ''' <summary>
      ''' Concatenates the first items as text, and an empty side contributes nothing. So "a" &amp;
      ''' empty gives "a", and two empty values give an item holding an empty string. Only first
      ''' items are joined, so {"a","b"} &amp; "c" yields "ac".
      ''' </summary>
      Public Shared Operator &(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As ExpressionValue
        If (pValue2.IsNothing) And (Not pValue1.IsNothing) Then
          Return New ExpressionValue(pValue1.GetScalarAs(Of String))
        ElseIf (pValue1.IsNothing) And (Not pValue2.IsNothing) Then
          Return New ExpressionValue(pValue2.GetScalarAs(Of String))
        ElseIf (pValue1.IsNothing) And (pValue2.IsNothing) Then
          Return New ExpressionValue(String.Empty)
        Else
          Return New ExpressionValue(pValue1.GetScalarAs(Of String) & pValue2.GetScalarAs(Of String))
        End If
      End Operator
      ''' <summary>
      ''' The Object overloads wrap the other operand, which Add flattens, so an array operand
      ''' contributes only its first element to the text.
      ''' </summary>
      Public Shared Operator &(pValue1 As ExpressionValue, pValue2 As Object) As ExpressionValue
        Return (pValue1 & New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator &(pValue1 As Object, pValue2 As ExpressionValue) As ExpressionValue
        Return (New ExpressionValue(pValue1) & pValue2)
      End Operator

      ''' <summary>
      ''' Arithmetic operators hand off to PerformArithmeticCalculation. The Object overloads wrap
      ''' and flatten the plain operand first, so an operand that is an array of several elements
      ''' makes the result NaN.
      ''' </summary>
      Public Shared Operator +(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As ExpressionValue
        Return PerformArithmeticCalculation(pValue1, pValue2, ArithmeticOperator.Plus)
      End Operator
      Public Shared Operator +(pValue1 As ExpressionValue, pValue2 As Object) As ExpressionValue
        Return (pValue1 + New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator +(pValue1 As Object, pValue2 As ExpressionValue) As ExpressionValue
        Return (New ExpressionValue(pValue1) + pValue2)
      End Operator

      Public Shared Operator -(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As ExpressionValue
        Return PerformArithmeticCalculation(pValue1, pValue2, ArithmeticOperator.Minus)
      End Operator
      Public Shared Operator -(pValue1 As ExpressionValue, pValue2 As Object) As ExpressionValue
        Return (pValue1 - New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator -(pValue1 As Object, pValue2 As ExpressionValue) As ExpressionValue
        Return (New ExpressionValue(pValue1) - pValue2)
      End Operator

      Public Shared Operator *(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As ExpressionValue
        Return PerformArithmeticCalculation(pValue1, pValue2, ArithmeticOperator.Multiply)
      End Operator
      Public Shared Operator *(pValue1 As ExpressionValue, pValue2 As Object) As ExpressionValue
        Return (pValue1 * New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator *(pValue1 As Object, pValue2 As ExpressionValue) As ExpressionValue
        Return (New ExpressionValue(pValue1) * pValue2)
      End Operator

      Public Shared Operator /(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As ExpressionValue
        Return PerformArithmeticCalculation(pValue1, pValue2, ArithmeticOperator.DivideBy)
      End Operator
      Public Shared Operator /(pValue1 As ExpressionValue, pValue2 As Object) As ExpressionValue
        Return (pValue1 / New ExpressionValue(pValue2))
      End Operator
      Public Shared Operator /(pValue1 As Object, pValue2 As ExpressionValue) As ExpressionValue
        Return (New ExpressionValue(pValue1) / pValue2)
      End Operator

      ''' <summary>
      ''' Mod needs two single, non-null numeric items; otherwise it returns an empty
      ''' ExpressionValue rather than NaN. Both sides are converted to Long before the remainder is
      ''' taken, so 7 Mod 3 gives 1. A zero divisor raises DivideByZeroException, as Long Mod does.
      ''' </summary>
      Public Shared Operator Mod(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As ExpressionValue
        If (Not pValue1.IsNumeric) OrElse (Not pValue2.IsNumeric) Then
          Return New ExpressionValue
        End If

        Return New ExpressionValue(pValue1.GetScalarAs(Of Long) Mod pValue2.GetScalarAs(Of Long))
      End Operator
      Public Shared Operator Mod(pValue1 As Object, pValue2 As ExpressionValue) As ExpressionValue
        Return (New ExpressionValue(pValue1) Mod pValue2)
      End Operator
      Public Shared Operator Mod(pValue1 As ExpressionValue, pValue2 As Object) As ExpressionValue
        Return (pValue1 Mod New ExpressionValue(pValue2))
      End Operator

      ''' <summary>
      ''' Returns a plain Boolean, judging each operand's first item through
      ''' TaskExecutionContext.EvaluateConditionValue. The right operand is evaluated only when the
      ''' left one is not judged true, and a null operand reference never counts as true.
      ''' </summary>
      Public Shared Operator Or(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As Boolean
        If pValue1 IsNot Nothing Then
          If TaskExecutionContext.EvaluateConditionValue(pValue1.GetScalar) Then
            Return True
          End If
        End If

        If pValue2 IsNot Nothing Then
          If TaskExecutionContext.EvaluateConditionValue(pValue2.GetScalar) Then
            Return True
          End If
        End If

        Return False
      End Operator
      ''' <summary>
      ''' Stops at the first operand that is a null reference or whose first item
      ''' TaskExecutionContext.EvaluateConditionValue does not judge true. The result is True only
      ''' when both operands pass.
      ''' </summary>
      Public Shared Operator And(pValue1 As ExpressionValue, pValue2 As ExpressionValue) As Boolean
        If pValue1 Is Nothing Then Return False
        If Not TaskExecutionContext.EvaluateConditionValue(pValue1.GetScalar) Then
          Return False
        End If

        If pValue2 Is Nothing Then Return False
        If Not TaskExecutionContext.EvaluateConditionValue(pValue2.GetScalar) Then
          Return False
        End If

        Return True
      End Operator

      ''' <summary>
      ''' These widening conversions let an ExpressionValue stand wherever these types are expected,
      ''' without an explicit cast. Each converts the first item through GetScalarAs, so an empty
      ''' value becomes the type's default, such as 0 or False.
      ''' </summary>
      Public Shared Widening Operator CType(pValue As ExpressionValue) As Boolean
        Return pValue.GetScalarAs(Of Boolean)
      End Operator
      Public Shared Widening Operator CType(pValue As ExpressionValue) As Byte
        Return pValue.GetScalarAs(Of Byte)
      End Operator
      Public Shared Widening Operator CType(pValue As ExpressionValue) As Short
        Return pValue.GetScalarAs(Of Short)
      End Operator
      Public Shared Widening Operator CType(pValue As ExpressionValue) As Integer
        Return pValue.GetScalarAs(Of Integer)
      End Operator
      Public Shared Widening Operator CType(pValue As ExpressionValue) As Long
        Return pValue.GetScalarAs(Of Long)
      End Operator
      Public Shared Widening Operator CType(pValue As ExpressionValue) As Single
        Return pValue.GetScalarAs(Of Single)
      End Operator
      Public Shared Widening Operator CType(pValue As ExpressionValue) As Double
        Return pValue.GetScalarAs(Of Double)
      End Operator
      Public Shared Widening Operator CType(pValue As ExpressionValue) As Decimal
        Return pValue.GetScalarAs(Of Decimal)
      End Operator
      Public Shared Widening Operator CType(pValue As ExpressionValue) As DateTime
        Return pValue.GetScalarAs(Of DateTime)
      End Operator
      ''' <summary>
      ''' An empty value converts to a null String reference, not to an empty string.
      ''' </summary>
      Public Shared Widening Operator CType(pValue As ExpressionValue) As String
        Return pValue.GetScalarAs(Of String)
      End Operator

      ''' <summary>
      ''' Conversions from arrays and lists create a multi-item value with one item per element.
      ''' String() is passed straight as the ParamArray, while value-type arrays are flattened by
      ''' Add, giving the same result.
      ''' </summary>
      Public Shared Widening Operator CType(pValue As String()) As ExpressionValue
        Return New ExpressionValue(pValue)
      End Operator
      ''' <summary>
      ''' Lists are copied to an array first, and that array's elements then become the items as
      ''' above.
      ''' </summary>
      Public Shared Widening Operator CType(pValue As List(Of String)) As ExpressionValue
        Return New ExpressionValue(pValue.ToArray)
      End Operator
      Public Shared Widening Operator CType(pValue As Boolean()) As ExpressionValue
        Return New ExpressionValue(pValue)
      End Operator
      Public Shared Widening Operator CType(pValue As List(Of Boolean)) As ExpressionValue
        Return New ExpressionValue(pValue.ToArray)
      End Operator
      ''' <summary>
      ''' A Byte array is spread into one Byte item per element rather than kept as a single binary
      ''' value.
      ''' </summary>
      Public Shared Widening Operator CType(pValue As Byte()) As ExpressionValue
        Return New ExpressionValue(pValue)
      End Operator
      Public Shared Widening Operator CType(pValue As List(Of Byte)) As ExpressionValue
        Return New ExpressionValue(pValue.ToArray)
      End Operator
      Public Shared Widening Operator CType(pValue As Short()) As ExpressionValue
        Return New ExpressionValue(pValue)
      End Operator
      Public Shared Widening Operator CType(pValue As List(Of Short)) As ExpressionValue
        Return New ExpressionValue(pValue.ToArray)
      End Operator
      Public Shared Widening Operator CType(pValue As Integer()) As ExpressionValue
        Return New ExpressionValue(pValue)
      End Operator
      Public Shared Widening Operator CType(pValue As List(Of Integer)) As ExpressionValue
        Return New ExpressionValue(pValue.ToArray)
      End Operator
      Public Shared Widening Operator CType(pValue As Long()) As ExpressionValue
        Return New ExpressionValue(pValue)
      End Operator
      Public Shared Widening Operator CType(pValue As List(Of Long)) As ExpressionValue
        Return New ExpressionValue(pValue.ToArray)
      End Operator
      Public Shared Widening Operator CType(pValue As Single()) As ExpressionValue
        Return New ExpressionValue(pValue)
      End Operator
      Public Shared Widening Operator CType(pValue As List(Of Single)) As ExpressionValue
        Return New ExpressionValue(pValue.ToArray)
      End Operator
      Public Shared Widening Operator CType(pValue As Double()) As ExpressionValue
        Return New ExpressionValue(pValue)
      End Operator
      Public Shared Widening Operator CType(pValue As List(Of Double)) As ExpressionValue
        Return New ExpressionValue(pValue.ToArray)
      End Operator
      Public Shared Widening Operator CType(pValue As DateTime()) As ExpressionValue
        Return New ExpressionValue(pValue)
      End Operator
      Public Shared Widening Operator CType(pValue As List(Of DateTime)) As ExpressionValue
        Return New ExpressionValue(pValue.ToArray)
      End Operator
      Public Shared Widening Operator CType(pValue As Guid()) As ExpressionValue
        Return New ExpressionValue(pValue)
      End Operator
      Public Shared Widening Operator CType(pValue As List(Of Guid)) As ExpressionValue
        Return New ExpressionValue(pValue.ToArray)
      End Operator
      ''' <summary>
      ''' The elements returned by the ObjectList's ToArray become individual items.
      ''' </summary>
      Public Shared Widening Operator CType(pValue As ObjectList) As ExpressionValue
        Return New ExpressionValue(pValue.ToArray)
      End Operator
    End Class

    ''' <summary>
    ''' Exposes a DataTable to expressions through one-based row and column numbers, converting each
    ''' to a zero-based index before touching the table. Only RemoveRow ignores out-of-range
    ''' numbers; the other members pass the converted index straight to the table's collections.
    ''' </summary>
    Public Class ExpressionDataTable
      ''' <summary>
      ''' Set once by the constructor. Every member works on this same table instance, so all
      ''' changes are made in place.
      ''' </summary>
      Private ReadOnly Property Table As DataTable = Nothing
      Public ReadOnly Property RowCount As Integer
        Get
          Return Me.Table.Rows.Count
        End Get
      End Property
      Public ReadOnly Property ColumnCount As Integer
        Get
          Return Me.Table.Columns.Count
        End Get
      End Property
      Friend Sub New(pTable As DataTable)
        Me.Table = pTable
      End Sub
      Public Sub RemoveRow(pRowNumber As Integer)
        Dim lRowIndex As Integer = 0

        lRowIndex = pRowNumber - 1
        ' Row numbers start at 1. Numbers of 0 or less and numbers beyond the row count are
        ' ignored, so RemoveRow(0) does nothing and RemoveRow(1) removes index 0.
        If (lRowIndex < 0) OrElse (pRowNumber > Me.Table.Rows.Count) Then
          ' Ignore attempts to delete row numbers which are outside the table range
          Return
        End If

        ' Remove the specified row
        Me.Table.Rows.RemoveAt(lRowIndex)
      End Sub
      ''' <summary>
      ''' Removes every row for which ContainsAnyCell reports a match for pCellType.
      ''' </summary>
      Public Sub RemoveRows(pCellType As Byte)
        ' Iterates over a snapshot list, so rows can be removed from Rows during the loop without
        ' disturbing the enumeration.
        For Each lRowToRemove As DataTableRow In Me.Table.Rows.ToList()
          If lRowToRemove.ContainsAnyCell(pCellType) Then
            Me.Table.Rows.Remove(lRowToRemove)
          End If
        Next
      End Sub
      Public Sub RemoveColumn(pColumnNumber As Integer)
        ' Converts the one-based number and leaves the removal to the table's own RemoveColumn.
        Me.Table.RemoveColumn(pColumnNumber - 1)
      End Sub
      ''' <summary>
      ''' Builds a new row from the source row's cells and inserts it before the target position.
      ''' CopyRow(2, 1) puts a copy of row 2 at the top, shifting the former rows 1 and 2 down to 2
      ''' and 3.
      ''' </summary>
      Public Sub CopyRow(pSourceRowNumber As Integer, pTargetRowNumber As Integer)
        Dim lNewRow As DataTableRow = Nothing

        lNewRow = New DataTableRow
        For Each lCell As DataTableCell In Me.Table.Rows(pSourceRowNumber - 1).Cells
          ' Each cell is duplicated through GetCopy and appended in the same order as in the
          ' source row.
          lNewRow.Cells.Add(lCell.GetCopy)
        Next

        Me.Table.Rows.Insert(pTargetRowNumber - 1, lNewRow)
      End Sub
      ''' <summary>
      ''' Inserts a new column definition with the source column's width settings, then inserts a
      ''' copy of the source cell into every row at the target position, so definitions and cells
      ''' stay aligned.
      ''' </summary>
      Public Sub CopyColumn(pSourceColumnNumber As Integer, pTargetColumnNumber As Integer)
        Dim lNewColumn As DataTableColumn = Nothing

        With Me.Table.Columns(pSourceColumnNumber - 1)
          ' The new column definition takes over only WidthType and WidthExpression from the
          ' source.
          lNewColumn = New DataTableColumn(.WidthType, .WidthExpression)
          Me.Table.Columns.Insert(pTargetColumnNumber - 1, lNewColumn)
        End With

        For Each lRow As DataTableRow In Me.Table.Rows
          ' The source cell is read before Insert runs, so it comes from its original position
          ' even when the target lies before it. CopyColumn(3, 1) copies cell index 2 to index 0
          ' and shifts the original to index 3.
          lRow.Cells.Insert(pTargetColumnNumber - 1, lRow.Cells(pSourceColumnNumber - 1).GetCopy)
        Next
      End Sub
      Public Function GetCellValue(pRowNumber As Integer, pColumnNumber As Integer) As ExpressionValue
        ' Wraps the raw cell value, so a cell holding an enumerable other than a string is
        ' flattened into several items.
        Return New ExpressionValue(Me.Table.Rows(pRowNumber - 1).Cells(pColumnNumber - 1).Value)
      End Function
      Public Sub SetCellValue(pRowNumber As Integer, pColumnNumber As Integer, pValue As Object)
        ' Only the first item of the given value is stored, so passing an array such as {4,5}
        ' writes 4 into the cell.
        Me.Table.Rows(pRowNumber - 1).Cells(pColumnNumber - 1).Value = New ExpressionValue(pValue).GetScalar
      End Sub
      Public Sub SortAscending(pColumnNumber As Integer)
        ' Sorting is left to the table's OrderBy, given the zero-based column index.
        Me.Table.OrderBy(pColumnNumber - 1, SortOrder.Ascending)
      End Sub
      Public Sub SortDescending(pColumnNumber As Integer)
        Me.Table.OrderBy(pColumnNumber - 1, SortOrder.Descending)
      End Sub
      ''' <summary>
      ''' Strict lookup: the same search as FindOptionalColumn, but it throws when no header
      ''' matches.
      ''' </summary>
      Public Function FindColumn(pName As String) As Integer
        Dim lColumn As Integer = 0

        lColumn = FindOptionalColumn(pName)
        ' Integer.MinValue is the not-found value from FindOptionalColumn. It cannot clash with a
        ' real result, which is always at least 1.
        If lColumn = Integer.MinValue Then
          Throw New Exception("A column named '" + pName + "' does not exist.")
        End If

        Return lColumn
      End Function
      ''' <summary>
      ''' Scans the header rows in the order GetHeaderRows yields them. It returns the one-based
      ''' column of the first DataTopHeader cell that has a non-null Raw value and whose display
      ''' text equals pName, compared with Visual Basic string equality.
      ''' </summary>
      Public Function FindOptionalColumn(pName As String) As Integer
        For Each lRow As DataTableRow In Me.Table.GetHeaderRows
          For I As Integer = 0 To lRow.Cells.Count - 1
            With lRow.Cells(I)
              ' Cells of other types, cells with no value and cells whose value type is not Raw
              ' are skipped.
              If (.Type = DataTableCellType.DataTopHeader) AndAlso (.Value IsNot Nothing) AndAlso (.ValueType = DataTableCellValueType.Raw) Then
                If .GetDisplayValue = pName Then
                  ' Column name found 
                  Return (I + 1)
                End If
              End If
            End With
          Next
        Next

        ' Not found: callers test for this value rather than for 0 or -1.
        Return Integer.MinValue
      End Function
    End Class

    ''' <summary>
    ''' Has no members, so any meaning it carries comes from its type alone.
    ''' </summary>
    Public Class ExpressionKeepOriginalStylePropertyValueIndicator
    End Class

    ''' <summary>
    ''' Pairs a text with a number. The Date constructor stores the date as its OLE Automation
    ''' number, so dates and numbers share the one numeric field.
    ''' </summary>
    Public Class Dual

      Friend Property Text As String = String.Empty
      Friend Property Number As Double = Double.MinValue

      Public Sub New(pText As String, pNumber As Double)
        Me.Text = pText
        Me.Number = pNumber
      End Sub

      Public Sub New(pText As String, pDateTime As Date)
        ' Hands over to the numeric constructor through ToOADate: whole days count from the OLE
        ' Automation starting day and the fraction is the time of day, so noon adds 0.5.
        Me.New(pText, pDateTime.ToOADate)
      End Sub
    End Class
  End Class
End Namespace
