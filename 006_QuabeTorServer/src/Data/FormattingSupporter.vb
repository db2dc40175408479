' Turns values into display text for a given culture, and checks whether a format string contains
' given phrases that are not escaped. Format picks a path from the value's runtime type. Integer
' types are widened to Int64 and Single and Double to Double before the format string and culture
' are applied. Any type it does not list raises an exception. The date and time helpers show
' DateTime.MinValue as "-" and otherwise use the culture's own patterns, and FormatShortDateTime
' joins the short date and short time helpers.
Namespace Data
  Friend Class FormattingSupporter

#Region "Conversion"

    Friend Shared Function Format(ByVal pValue As Object, ByVal pFormatString As String, ByVal pCulture As Globalization.CultureInfo) As String
      ' A null value gives an empty string instead of an error.
      If pValue Is Nothing Then Return String.Empty
      Select Case pValue.GetType
        Case GetType(Boolean)
          ' Booleans ignore the format string; only the culture is used.
          Return DirectCast(pValue, Boolean).ToString(pCulture)
        Case GetType(Byte), GetType(Int16), GetType(Integer), GetType(Int64)
          ' Widening lets one call cover all four integer sizes, e.g. a Byte 5 with "D3" gives
          ' "005"; unsigned types and SByte are not listed and reach the exception.
          Return Convert.ToInt64(pValue).ToString(pFormatString, pCulture)
        Case GetType(Single), GetType(Double)
          Return Convert.ToDouble(pValue).ToString(pFormatString, pCulture)
        Case GetType(Decimal)
          Return DirectCast(pValue, Decimal).ToString(pFormatString, pCulture)
        Case GetType(DateTime)
          Return DirectCast(pValue, DateTime).ToString(pFormatString, pCulture)
        Case GetType(String)
          ' Strings come back unchanged, whatever the format string.
          Return DirectCast(pValue, String)
        Case Else
          Throw New Exception("The type '" & pValue.GetType.Name & "' cannot be formatted.")
      End Select
    End Function
    Friend Shared Function FormatNumber(ByVal pValue As Double, ByVal pFormatString As String, ByVal pCulture As Globalization.CultureInfo) As String
      Return pValue.ToString(pFormatString, pCulture)
    End Function
    Friend Shared Function FormatShortDate(ByVal pValue As DateTime, ByVal pCulture As Globalization.CultureInfo) As String
      ' MinValue counts as "not set" and is shown as "-".
      If pValue = DateTime.MinValue Then
        Return "-"
      Else
        Return pValue.ToString(pCulture.DateTimeFormat.ShortDatePattern, pCulture)
      End If
    End Function
    Friend Shared Function FormatShortTime(ByVal pValue As DateTime, ByVal pCulture As Globalization.CultureInfo) As String
      If pValue = DateTime.MinValue Then
        Return "-"
      Else
        Return pValue.ToString(pCulture.DateTimeFormat.ShortTimePattern, pCulture)
      End If
    End Function
    Friend Shared Function FormatShortDateTime(ByVal pValue As DateTime, ByVal pCulture As Globalization.CultureInfo, Optional ByVal pSeparator As String = " ") As String
      ' MaxValue stands for "nothing planned" (see Task.GetNextPlannedExecutionDateTimeUtc).
      If pValue = DateTime.MinValue OrElse pValue = DateTime.MaxValue Then
        Return "-"
      Else
        Return FormatShortDate(pValue, pCulture) & pSeparator & FormatShortTime(pValue, pCulture)
      End If
    End Function
    Friend Shared Function FormatLongTime(ByVal pValue As DateTime, ByVal pCulture As Globalization.CultureInfo) As String
      If pValue = DateTime.MinValue Then
        Return "-"
      Else
        Return pValue.ToString(pCulture.DateTimeFormat.LongTimePattern, pCulture)
      End If
    End Function

#End Region

#Region "Tools"

    ''' <summary>
    ''' Returns True at the first phrase that matches, so an empty phrase list gives False.
    ''' </summary>
    Friend Shared Function FormatStringContainsUnescaped(ByVal pFormatString As String, ByVal pPhrases As IEnumerable(Of String)) As Boolean
      For Each wPhrase In pPhrases
        If FormatStringContainsUnescaped(pFormatString, wPhrase) = True Then Return True
      Next
      Return False
    End Function
    ''' <summary>
    ''' A match counts as escaped only when the single character just before it is a backslash; e.g.
    ''' phrase "MM" in "yyyy\MM" is found at 5 after "\", so the search goes on from 6, finds
    ''' nothing and returns False.
    ''' </summary>
    Private Shared Function FormatStringContainsUnescaped(ByVal pFormatString As String, ByVal pPhrase As String) As Boolean
      Dim wPosition As Int32 = 0
      Do
        wPosition = pFormatString.IndexOf(pPhrase, wPosition)
        If wPosition = -1 Then Return False
        If wPosition = 0 Then Return True
        If pFormatString(wPosition - 1) <> "\" Then Return True
        ' Moving one past the escaped match lets overlapping later matches still be found.
        wPosition += 1
      Loop
    End Function

#End Region

  End Class

End Namespace
