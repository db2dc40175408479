Imports System.Globalization
Imports System.Text

Namespace Json
  ''' <summary>
  ''' Recursive-descent reader over a character array with one cursor. Each routine reads from the
  ''' cursor and leaves it just past what it consumed.
  ''' </summary>
  Friend Class JsonParser

    #Region " 'Shared' declarations "

    #End Region

    #Region " Constructors/Destructors "

    Friend Sub New(ByVal pJsonString As String)
      MyBase.New()
      ' The string is copied to a char array, and the cursor starts at the first character.
      _JsonSource = CType(pJsonString, Char())
      JsonCursorPosition = 0
    End Sub

    #End Region

    #Region " Private properties "

    ' Input parameters
    Private _JsonSource As Char() = Nothing
    Private ReadOnly Property JsonSource() As Char()
      Get
        Return _JsonSource
      End Get
    End Property

    ' Internal cursor
    Private _JsonCursorPosition As Integer = Integer.MinValue
    Private Property JsonCursorPosition() As Integer
      Get
        Return _JsonCursorPosition
      End Get
      Set
        _JsonCursorPosition = Value
      End Set
    End Property

    #End Region

    #Region " Private methods "

    Private Function ParseJsonNode(ByVal pRequiresObjectOrArray As Boolean) As JsonNode
      Dim lCurrentChar As Char = Nothing
      ' Move cursor to next significative character
      MoveCursorToNextNonWhitespaceChar()
      ' Check which kind of node are we expecting to parse
      lCurrentChar = JsonSource(JsonCursorPosition)
      ' The opening bracket is consumed here, so ParseJsonArray and ParseJsonObject start inside
      ' the container.
      Select Case lCurrentChar
        Case "["c
          JsonCursorPosition += 1
          Return ParseJsonArray()
        Case "{"c
          JsonCursorPosition += 1
          Return ParseJsonObject()
        Case Else
          ' Only the root must be an object or array; nested positions also accept literals.
          If pRequiresObjectOrArray Then
            Throw New Exception("Invalid character at position " & (JsonCursorPosition + 1).ToString & ", because either '{' or '[' was expected.")
          End If
          Return JsonValue.FromValue(ParseJsonLiteral)
      End Select
    End Function

    Private Function ParseJsonArray() As JsonArray
      Dim lCurrentChar As Char = Nothing
      Dim lJsonArray As New JsonArray
      ' Loop thru the array elements, until cursor is on a closing bracket
      Do
        MoveCursorToNextNonWhitespaceChar()
        ' If current character is a closing bracket, there are no further items in current object
        If JsonSource(JsonCursorPosition) <> "]" Then lJsonArray.Add(ParseJsonNode(False))
        MoveCursorToNextNonWhitespaceChar()
        lCurrentChar = JsonSource(JsonCursorPosition)
        ' Check which kind of node are we expecting to parse
        Select Case lCurrentChar
          Case ","c
            JsonCursorPosition += 1
          Case "]"c
            JsonCursorPosition += 1
            Return lJsonArray
          Case Else
            Throw New Exception("Invalid character at position " & (JsonCursorPosition + 1).ToString & ", because either ',' or ']' was expected.")
        End Select
      Loop
    End Function

    Private Function ParseJsonObject() As JsonObject
      Dim lJsonObject As New JsonObject
      Dim lIsMultipleProperty As Boolean = False
      ' Loop thru the object properties, until cursor is on a closing brace
      Do
        MoveCursorToNextNonWhitespaceChar()
        ' Check which kind of node are we expecting to parse
        Select Case JsonSource(JsonCursorPosition)
          ' A closing brace was found
          Case "}"c
            JsonCursorPosition += 1
            Return lJsonObject
          ' A comma was found (cursor will be on a comma when additional properties are available to read)
          Case ","c
            ' A comma is only accepted after the first property, so {,"a":1} throws.
            If Not lIsMultipleProperty Then
              Throw New Exception("Invalid character ',' at position " & JsonCursorPosition.ToString & ".")
            End If
            JsonCursorPosition += 1
            lJsonObject.SetPropertyByName(ParseJsonProperty)
          Case Else
            lJsonObject.SetPropertyByName(ParseJsonProperty)
            lIsMultipleProperty = True
        End Select
      Loop
    End Function

    Private Function ParseJsonLiteral() As Object
      MoveCursorToNextNonWhitespaceChar()
      If JsonSource(JsonCursorPosition) = """" Then Return ParseDoubleQuotedJsonLiteral Else Return ParseNonDoubleQuotedJsonLiteral
    End Function

    Private Function ParseDoubleQuotedJsonLiteral() As String
      Dim lChar As Char = Nothing
      Dim lLiteralBuilder As New StringBuilder
      Dim lPreviousCharWasBackslash As Boolean = False

      ' Move cursor one char right (it should be on the starting double quote)
      Do
        JsonCursorPosition += 1
        ' Reaching the last character of the source without a closing quote throws. A string can
        ' never be the final character of a document whose root is an object or array.
        If JsonCursorPosition = JsonSource.Length - 1 Then Throw New Exception("An unclosed string has been found at the end of the JSON.")

        ' Get current character
        lChar = JsonSource(JsonCursorPosition)

        ' Test if previous char was a backslash
        If lPreviousCharWasBackslash Then
          ' Recover escaped character
          lPreviousCharWasBackslash = False
          ' Only t, n, r, b, f and u are decoded. Any other escaped character is kept as is, so \" gives
          ' a quote and \\ a backslash.
          Select Case lChar
            Case "t"c
              lLiteralBuilder.Append(vbTab)
            Case "b"c
              lLiteralBuilder.Append(vbBack)
            Case "f"c
              lLiteralBuilder.Append(vbFormFeed)
            Case "n"c
              lLiteralBuilder.Append(vbLf)
            Case "r"c
              lLiteralBuilder.Append(vbCr)
            Case "u"c
              lLiteralBuilder.Append(ChrW(Int32.Parse(CStr(JsonSource(JsonCursorPosition + 1)) & CStr(JsonSource(JsonCursorPosition + 2)) & CStr(JsonSource(JsonCursorPosition + 3)) & CStr(JsonSource(JsonCursorPosition + 4)), NumberStyles.HexNumber)))
              JsonCursorPosition += 4
            Case Else
              lLiteralBuilder.Append(lChar)
          End Select
        Else
          ' Test current char against special chars
          Select Case lChar
            Case """"c
              ' The cursor ends just past the closing quote.
              JsonCursorPosition += 1
              Return lLiteralBuilder.ToString
            Case "\"c
              lPreviousCharWasBackslash = True
            Case Else
              lLiteralBuilder.Append(lChar)
          End Select
        End If
      Loop
    End Function

    Private Function ParseNonDoubleQuotedJsonLiteral() As Object
      Dim lChar As Char = Nothing
      Dim lLiteral As String
      Dim lLiteralBuilder As New StringBuilder
      Dim lDecimalLiteral As Decimal = Decimal.MinValue

      Do
        ' If the cursor arrives to the end of the JSON code, current literal has to be closed
        If JsonCursorPosition = JsonSource.Length - 1 Then Exit Do
        ' Get current character
        lChar = JsonSource(JsonCursorPosition)
        ' Test if literal should be closed
        Select Case lChar
          ' Whitespace and the delimiters , ] } end an unquoted literal and are left for the
          ' caller.
          Case ChrW(9), ChrW(10), ChrW(13), ChrW(32)
            Exit Do
          Case ","c, "]"c, "}"c
            Exit Do
          Case Else
            lLiteralBuilder.Append(lChar)
        End Select
        JsonCursorPosition += 1
      Loop

      ' Compose string literal
      lLiteral = lLiteralBuilder.ToString
      ' Test special literals
      If lLiteral = "null" Then Return Nothing
      ' null, true and false match only in lower case. Other text is tried as a Decimal with the
      ' invariant culture and NumberStyles.Any, so "1e3" gives 1000. Text that fails, including
      ' numbers beyond the Decimal range, is returned as a string.
      If lLiteral = "true" Then Return True
      If lLiteral = "false" Then Return False
      ' Test if literal is numeric
      If Decimal.TryParse(lLiteral, NumberStyles.Any, CultureInfo.InvariantCulture, lDecimalLiteral) Then Return lDecimalLiteral
      ' Default: return literal as string
      Return lLiteral
    End Function

    Private Function ParseJsonProperty() As JsonProperty
      ' The name goes through the literal reader, so an unquoted name is accepted as well.
      Dim lName As String = String.Empty
      Dim lValue As JsonNode = Nothing

      ' Get property name by parsing it as a string literal
      lName = CStr(ParseJsonLiteral)

      ' Cursor should be at this point on a separator colon
      MoveCursorToNextNonWhitespaceChar()
      ' Whitespace before the colon is skipped; any other character there throws.
      If JsonSource(JsonCursorPosition) <> ":" Then Throw New Exception("Invalid character at position " & JsonCursorPosition.ToString & ", because ':' was expected.")
      JsonCursorPosition += 1

      ' Get value as the descendant node
      lValue = ParseJsonNode(False)
      Return New JsonProperty(lName, lValue)
    End Function

    ' Utility routines
    Private Sub MoveCursorToNextCharExcept(ByVal ParamArray pChars() As Char)
      ' Neither scan moves past the last index, so reading JsonSource at the cursor stays in range
      ' for non-empty input.
      Do Until JsonCursorPosition = JsonSource.Length - 1 OrElse Not pChars.Contains(JsonSource(JsonCursorPosition))
        JsonCursorPosition += 1
      Loop
    End Sub
    Private Sub MoveCursorToNextChar(ByVal ParamArray pChars() As Char)
      Do Until JsonCursorPosition = JsonSource.Length - 1 OrElse pChars.Contains(JsonSource(JsonCursorPosition))
        JsonCursorPosition += 1
      Loop
    End Sub
    Private Sub MoveCursorToNextNonWhitespaceChar()
      MoveCursorToNextCharExcept(" "c, ChrW(9), ChrW(13), ChrW(10))
    End Sub

    #End Region

    #Region " Friend methods "

    ' Entry point of the parser for the current node
    Friend Function Parse() As JsonNode
      Return ParseJsonNode(True)
    End Function

    #End Region

  End Class
End Namespace
