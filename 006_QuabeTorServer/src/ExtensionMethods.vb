Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Nodes
Imports System.Threading.Tasks
Imports QuabeTor.Server.Collections
Imports QuabeTor.Server.Localization
Imports QuabeTor.Server.Persistency
Imports QuabeTor.Server.Persistency.Entities

''' <summary>
''' Contains runtime extensions used within the application.
''' </summary>
Friend Module ExtensionMethods
  ''' <summary>
  ''' Wait for the specified task to finish. Exceptions that are thrown by the task will be rethrown. Awaiting tasks that are directly taking
  ''' a lock or are invoked via the UI thread is prohibited and will raise a deadlock. Cancel a task by calling the CancellationTokenSource.
  ''' </summary>
  ''' <param name="pTask">The task to await or to cancel.</param>
  <Extension()>
  Friend Sub [Await](pTask As System.Threading.Tasks.Task)
    ' A timeout of -1 milliseconds tells Task.Wait to wait without limit, so this overload never
    ' throws TimeoutException.
    [Await](pTask, TimeSpan.FromMilliseconds(-1))
  End Sub

  ''' <summary>
  ''' Wait for the specified task to finish or until the specified timeout span is exceeded. Exceptions that are thrown by the task will be rethrown.
  ''' Awaiting tasks that are directly taking a lock or are invoked via the UI thread is prohibited and will raise a deadlock. Cancel a task by calling the
  ''' CancellationTokenSource.
  ''' </summary>
  ''' <param name="pTask">The task to await or to cancel.</param>
  ''' <param name="pTimeout">The timeout to wait for.</param>
  ''' <exception cref="TimeoutException">The timeout to exceed has been exceeded.</exception>
  ''' <exception cref="Exception">An error occurred while waiting for the specified task.</exception>
  <Extension()>
  Friend Sub [Await](pTask As System.Threading.Tasks.Task, pTimeout As TimeSpan)
    Try
      ' Task.Wait returns False when the timeout elapses. The task is not cancelled and keeps
      ' running after the TimeoutException.
      If (Not pTask.Wait(pTimeout)) Then
        Throw New TimeoutException
      End If
    Catch e As AggregateException
      ' Task.Wait wraps task failures in an AggregateException. Only the first inner exception is
      ' rethrown, so callers catch the task's own exception type; any further inner exceptions are
      ' dropped.
      Throw e.InnerException
    Catch e As Exception
      ' The TimeoutException thrown above also passes through here and reaches the caller as a
      ' TimeoutException.
      Throw e
    End Try
  End Sub

  ''' <summary>
  ''' Wait for the specified task to finish. Exceptions that are thrown by the task will be rethrown. Awaiting tasks that are directly taking
  ''' a lock or are invoked via the UI thread is prohibited and will raise a deadlock. Cancel a task by calling the CancellationTokenSource.
  ''' </summary>
  ''' <typeparam name="T">The task return type.</typeparam>
  ''' <param name="pTask">The task to await or to cancel.</param>
  ''' <returns>The return value of the task to await.</returns>
  <Extension()>
  Friend Function [Await](Of T)(pTask As System.Threading.Tasks.Task(Of T)) As T
    Return [Await](Of T)(pTask, TimeSpan.FromMilliseconds(-1))
  End Function

  ''' <summary>
  ''' Wait for the specified task to finish or until the specified timeout span is exceeded. Exceptions that are thrown by the task will be rethrown.
  ''' Awaiting tasks that are directly taking a lock or are invoked via the UI thread is prohibited and will raise a deadlock. Cancel a task by calling the
  ''' CancellationTokenSource.
  ''' </summary>
  ''' <typeparam name="T">The task return type.</typeparam>
  ''' <param name="pTask">The task to await or to cancel.</param>
  ''' <returns>The return value of the task to await.</returns>
  ''' <param name="pTimeout">The timeout to wait for.</param>
  ''' <exception cref="TimeoutException">The timeout to exceed has been exceeded.</exception>
  ''' <exception cref="Exception">An error occurred while waiting for the specified task.</exception>
  <Extension()>
  Friend Function [Await](Of T)(pTask As System.Threading.Tasks.Task(Of T), pTimeout As TimeSpan) As T
    Try
      If (Not pTask.Wait(pTimeout)) Then
        Throw New TimeoutException
      End If
      ' The read happens only after a successful Wait, so it does not block.
      Return pTask.Result
    Catch e As AggregateException
      ' Unwraps the first inner exception, the same as the non-generic overload.
      Throw e.InnerException
    Catch e As Exception
      Throw e
    End Try
  End Function

  ''' <summary>
  ''' Gets a JSON object.
  ''' </summary>
  ''' <param name="pNode">The node of the JSON object.</param>
  ''' <param name="pPath">The path of the JSON object.</param>
  ''' <param name="pDefaultValue">The value to return and to assign if the JSON object is not found.</param>
  ''' <returns>The value or the default value if not found.</returns>
  <Extension()>
  Friend Function GetObject(pNode As JsonNode, pPath As String, Optional pDefaultValue As JsonObject = Nothing) As JsonObject
    Dim lNode As JsonNode = Nothing

    ' A missing property and an explicit JSON null both yield Nothing here, so both return
    ' pDefaultValue.
    lNode = GetProperty(pNode, pPath)
    If (lNode Is Nothing) Then
      Return pDefaultValue
    ElseIf (TypeOf lNode Is JsonObject) Then
      ' An array or a scalar at the path is an error, not a reason to fall back to the default.
      Return lNode.AsObject()
    Else
      Throw New Exception($"The JSON path '{pPath}' does not contain an object.")
    End If
  End Function

  ''' <summary>
  ''' Gets a JSON array.
  ''' </summary>
  ''' <param name="pNode">The node of the JSON array.</param>
  ''' <param name="pPath">The path of the JSON array.</param>
  ''' <param name="pDefaultValue">The value to return and to assign if the JSON array is not found.</param>
  ''' <returns>The value or the default value if not found.</returns>
  <Extension()>
  Friend Function GetArray(pNode As JsonNode, pPath As String, Optional pDefaultValue As JsonArray = Nothing) As JsonArray
    Dim lNode As JsonNode = Nothing

    lNode = GetProperty(pNode, pPath)
    If (lNode Is Nothing) Then
      Return pDefaultValue
    ElseIf (TypeOf lNode Is JsonArray) Then
      Return lNode.AsArray()
    Else
      Throw New Exception($"The JSON path '{pPath}' does not contain an array.")
    End If
  End Function

  ''' <summary>
  ''' Gets a JSON string.
  ''' </summary>
  ''' <param name="pNode">The node of the JSON string.</param>
  ''' <param name="pPath">The path of the JSON string.</param>
  ''' <param name="pDefaultValue">The value to return and to assign if the JSON string is not found.</param>
  ''' <returns>The value or the default value if not found.</returns>
  <Extension()>
  Friend Function GetString(pNode As JsonNode, pPath As String, Optional pDefaultValue As String = "") As String
    Dim lNode As JsonNode = Nothing

    lNode = GetProperty(pNode, pPath)
    If (lNode Is Nothing) Then
      Return pDefaultValue
    ElseIf (TypeOf lNode IsNot JsonValue) Then
      Throw New Exception($"The JSON path '{pPath}' does not contain a string.")
    End If
    ' Only a JSON string is read; a number or boolean at the path makes GetValue throw instead of
    ' being converted to text.
    Return lNode.AsValue().GetValue(Of String)()
  End Function

  ''' <summary>
  ''' Gets a JSON boolean.
  ''' </summary>
  ''' <param name="pNode">The node of the JSON boolean.</param>
  ''' <param name="pPath">The path of the JSON boolean.</param>
  ''' <param name="pDefaultValue">The value to return and to assign if the JSON boolean is not found.</param>
  ''' <returns>The value or the default value if not found.</returns>
  <Extension()>
  Friend Function GetBoolean(pNode As JsonNode, pPath As String, Optional pDefaultValue As Boolean = False) As Boolean
    Dim lNode As JsonNode = Nothing

    lNode = GetProperty(pNode, pPath)
    If (lNode Is Nothing) Then
      Return pDefaultValue
    ElseIf (TypeOf lNode IsNot JsonValue) Then
      Throw New Exception($"The JSON path '{pPath}' does not contain a boolean.")
    End If
    ' Only JSON true or false is accepted; the strings "true" and "false" are not converted.
    Return lNode.AsValue().GetValue(Of Boolean)()
  End Function

  ''' <summary>
  ''' Gets a JSON byte.
  ''' </summary>
  ''' <param name="pNode">The node of the JSON byte.</param>
  ''' <param name="pPath">The path of the JSON byte.</param>
  ''' <param name="pDefaultValue">The value to return and to assign if the JSON byte is not found.</param>
  ''' <returns>The value or the default value if not found.</returns>
  <Extension()>
  Friend Function GetByte(pNode As JsonNode, pPath As String, Optional pDefaultValue As Byte = Nothing) As Byte
    Dim lNode As JsonNode = Nothing

    lNode = GetProperty(pNode, pPath)
    If (lNode Is Nothing) Then
      Return pDefaultValue
    ElseIf (TypeOf lNode IsNot JsonValue) Then
      Throw New Exception($"The JSON path '{pPath}' does not contain a number.")
    End If
    ' The Decimal from GetNumber narrows to Byte with banker's rounding (2.5 gives 2, 3.5 gives
    ' 4). Values outside 0 to 255 raise OverflowException.
    Return GetNumber(lNode.AsValue().GetValue(Of System.Text.Json.JsonElement))
  End Function

  ''' <summary>
  ''' Gets a JSON double.
  ''' </summary>
  ''' <param name="pNode">The node of the JSON double.</param>
  ''' <param name="pPath">The path of the JSON double.</param>
  ''' <param name="pDefaultValue">The value to return and to assign if the JSON double is not found.</param>
  ''' <returns>The value or the default value if not found.</returns>
  <Extension()>
  Friend Function GetDouble(pNode As JsonNode, pPath As String, Optional pDefaultValue As Double = Double.NaN) As Double
    Dim lNode As JsonNode = Nothing

    lNode = GetProperty(pNode, pPath)
    If (lNode Is Nothing) Then
      Return pDefaultValue
    ElseIf (TypeOf lNode IsNot JsonValue) Then
      Throw New Exception($"The JSON path '{pPath}' does not contain a double.")
    Else
      ' JSON has no NaN literal, so NaN is stored as the string "NaN". It has to be caught before
      ' GetNumber, because Decimal cannot hold or parse NaN.
      If (lNode.AsValue().ToString() = "NaN") Then
        Return Double.NaN
      Else
        ' Values go through Decimal, so magnitudes beyond Decimal's range (about 7.9E+28) fail,
        ' and precision is limited to Decimal's 28 to 29 digits.
        Return GetNumber(lNode.AsValue().GetValue(Of System.Text.Json.JsonElement))
      End If
    End If
  End Function

  ''' <summary>
  ''' Gets a JSON integer.
  ''' </summary>
  ''' <param name="pNode">The node of the JSON integer.</param>
  ''' <param name="pPath">The path of the JSON integer.</param>
  ''' <param name="pDefaultValue">The value to return and to assign if the JSON integer is not found.</param>
  ''' <returns>The value or the default value if not found.</returns>
  <Extension()>
  Friend Function GetInt32(pNode As JsonNode, pPath As String, Optional pDefaultValue As Int32 = Int32.MinValue) As Int32
    ' Int32.MinValue is the default, which lets callers tell "not set" apart from a stored 0.
    Dim lNode As JsonNode = Nothing

    lNode = GetProperty(pNode, pPath)
    If (lNode Is Nothing) Then
      Return pDefaultValue
    ElseIf (TypeOf lNode IsNot JsonValue) Then
      Throw New Exception($"The JSON path '{pPath}' does not contain a number.")
    End If
    ' Decimal narrows to Int32 with banker's rounding (7.5 gives 8). Values outside the Int32
    ' range raise OverflowException.
    Return GetNumber(lNode.AsValue().GetValue(Of System.Text.Json.JsonElement))
  End Function

  ''' <summary>
  ''' Checks if the specified JSON item contains the specified property.
  ''' </summary>
  ''' <param name="pNode">The node to check for a specific property.</param>
  ''' <param name="pPath">The path of the property to check.</param>
  ''' <returns>True if the object contains the property, false if not.</returns>
  <Extension()>
  Friend Function HasProperty(pNode As JsonNode, pPath As String) As Boolean
    ' A property set to JSON null counts as absent, so this is always the exact opposite of
    ' IsNull.
    Return (GetProperty(pNode, pPath) IsNot Nothing)
  End Function

  ''' <summary>
  ''' Checks if the specified JSON item is NULL.
  ''' </summary>
  ''' <param name="pNode">The node to check.</param>
  ''' <param name="pPath">The path of the item to check.</param>
  ''' <returns>True if the item is NULL, false if not.</returns>
  <Extension()>
  Friend Function IsNull(pNode As JsonNode, pPath As String) As Boolean
    ' True both when the property is missing and when it holds JSON null.
    Return (GetProperty(pNode, pPath) Is Nothing)
  End Function

  ''' <summary>
  ''' Gets a JSON property by its path.
  ''' </summary>
  ''' <param name="pNode">The parent node of the property to get.</param>
  ''' <param name="pPath">The path of the property to get.</param>
  ''' <returns>Returns the value of the property or NULL.</returns>
  Private Function GetProperty(pNode As JsonNode, pPath As String) As JsonNode
    Dim lParentNode As JsonNode = pNode

    ' With a null root node, every getter returns its default instead of failing.
    If (pNode Is Nothing) Then
      Return Nothing
    End If

    ' Path segments are separated by "/", so "Layout/Width" reads node("Layout")("Width").
    For Each lSubPath As String In pPath.Split("/"c)
      Select Case lParentNode.GetType()
        Case GetType(JsonArray)
          Debugger.Break()
        Case GetType(JsonObject)
          ' The JsonObject indexer gives Nothing for a missing key, so an absent intermediate
          ' object ends the walk early.
          lParentNode = lParentNode.AsObject()(lSubPath)
          If (lParentNode Is Nothing) Then
            Return Nothing
          End If
        Case Else
          ' A scalar value has no properties, so the remaining segments cannot be resolved.
          Return Nothing
      End Select
    Next

    Return lParentNode
  End Function

  ''' <summary>
  ''' Gets a decimal number from a JSON element.
  ''' </summary>
  ''' <param name="pElement">The JSON element containing the number.</param>
  ''' <returns>The number value.</returns>
  Private Function GetNumber(pElement As System.Text.Json.JsonElement) As Decimal
    ' Nothing assigns 0 here; TryParse fills this in.
    Dim lValue As Decimal = Nothing

    Select Case pElement.ValueKind
      Case System.Text.Json.JsonValueKind.Array
        Throw New Exception("A JSON array cannot be converted to a number.")
      Case System.Text.Json.JsonValueKind.True, System.Text.Json.JsonValueKind.False
        Throw New Exception("A JSON boolean cannot be converted to a number.")
      Case System.Text.Json.JsonValueKind.Null
        ' JSON null reads as 0, not as the caller's default.
        Return 0
      Case System.Text.Json.JsonValueKind.Number
        ' GetDecimal throws when the number does not fit a Decimal.
        Return pElement.GetDecimal
      Case System.Text.Json.JsonValueKind.Object
        Throw New Exception("A JSON object cannot be converted to a number.")
      Case System.Text.Json.JsonValueKind.String
        ' NumberStyles.Any with the invariant culture accepts strings like "1e3" (1000) and
        ' "(1,200.5)" (-1200.5). The comma is a group separator, so "1,5" reads as 15.
        If (Decimal.TryParse(pElement.GetString, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, lValue)) Then
          Return lValue
        Else
          Throw New Exception($"JSON string '{pElement.GetString}' cannot be converted to a number.")
        End If
      Case Else
        Throw New Exception($"JSON values of type '{pElement.ValueKind.ToString}' cannot be converted to a number.")
    End Select
  End Function

  ''' <summary>
  ''' Gets the luminance of a color based on the ITU-R BT.601 luma coefficients.
  ''' </summary>
  ''' <param name="pColor">The color.</param>
  ''' <returns>The luminance value of the color.</returns>
  <Extension()>
  Friend Function GetLuminance(pColor As Drawing.Color) As Double
    ' Gives a value from 0 to 1: white is 1.0, black is 0, and pure red is 0.299. Alpha is
    ' ignored.
    Return (((0.299 * pColor.R) + (0.587 * pColor.G) + (0.114 * pColor.B)) / 255)
  End Function

  ''' <summary>
  ''' Checks if the string contains all of the specified phrases.
  ''' </summary>
  ''' <param name="pString">The string.</param>
  ''' <param name="pPhrases">The phrases.</param>
  ''' <returns>Bool indicating if all phrases are contained in the string.</returns>
  <Extension()>
  Friend Function ContainsAll(pString As String, ParamArray pPhrases() As String) As Boolean
    ' An empty phrase list returns True. String.Contains compares ordinally, so the match is
    ' case-sensitive.
    For Each lPhrase As String In pPhrases
      If Not pString.Contains(lPhrase) Then
        Return False
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Converts a typical string array to an array of localizable strings.
  ''' </summary>
  ''' <param name="pArray">The array to convert.</param>
  ''' <returns>The array of localizable strings.</returns>
  <Extension()>
  Friend Function ToLocalizableStrings(pArray As String()) As LocalizableString()
    Dim lList As New List(Of LocalizableString)

    For Each lLiteral As String In pArray
      lList.Add(New LocalizableString(lLiteral))
    Next
    Return lList.ToArray
  End Function

  ''' <summary>
  ''' Converts parameter values to evaluated parameter values.
  ''' </summary>
  ''' <param name="pParameterValues">The list of parameter values to convert.</param>
  ''' <returns>The list of evaluated parameter values.</returns>
  ''' <exception cref="Exception">An exception occurred when evaluating the parameter values.</exception>
  <Extension()>
  Friend Function ToEvaluatedParameterValues(pParameterValues As EntityList(Of ParameterValue)) As IEnumerable(Of EvaluatedParameterValue)
    Dim lList As New List(Of EvaluatedParameterValue)
    Dim lValues As ObjectList = Nothing

    For Each lParameterValue As ParameterValue In pParameterValues
      ' A fresh list is made per parameter so that values never carry over between parameters.
      lValues = New ObjectList()
      Try
        For Each lExpression As Expression In lParameterValue.Values
          ' One expression may yield several values. All of them are flattened in expression order
          ' into one list.
          lValues.AddRange(lExpression.Evaluate())
        Next
      Catch e As Exception
        ' The first failing parameter aborts the whole conversion, and no partial result is
        ' returned. The parameter name is added to the message.
        Throw New Exception($"An exception occurred when evaluating the values for parameter '{lParameterValue.ParameterName}'.", e)
      End Try
      lList.Add(New EvaluatedParameterValue(lParameterValue.ParameterName, lValues))
    Next

    ' Returned as a filled list, so every expression has already been evaluated when this returns.
    Return lList
  End Function
  ''' <summary>
  ''' The localized singular name of an entity type (LocalizationSupporter.GetEntityTypeSingularName).
  ''' </summary>
  <Extension()>
  Friend Function GetEntityTypeSingularName(pType As Type) As LocalizableString
    Return LocalizationSupporter.GetEntityTypeSingularName(pType)
  End Function

  ''' <summary>
  ''' The localized caption of an enum value (LocalizationSupporter.GetEnumValueCaption).
  ''' </summary>
  <Extension()>
  Friend Function GetEnumValueCaption(pValue As [Enum]) As LocalizableString
    Return LocalizationSupporter.GetEnumValueCaption(pValue)
  End Function
End Module
