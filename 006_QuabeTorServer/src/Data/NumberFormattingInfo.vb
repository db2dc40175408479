' Checks whether a piece of text is how a Double renders under a .NET format string, using
' configurable thousands and decimal separators. The format objects are built once per instance,
' and one object serves both numbers and currency unless the four-separator constructor supplies
' distinct currency separators. MatchesFormattedText first tries the raw value and then rounded
' Decimal candidates from TruncateNumber. TruncateNumber takes its precision from
' GetNumberOfDecimalPlaces, which formats a probe value. The whole check repeats with the currency
' separators when they differ.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports QuabeTor.Server.Runtime
Imports QuabeTor.Server.Debugging

Namespace Data
Friend Class NumberFormattingInfo

    Friend ReadOnly Property NumberFormatInfo As NumberFormatInfo = Nothing

    Friend ReadOnly Property CurrencyFormatInfo As NumberFormatInfo = Nothing

    ''' <summary>
    ''' Both properties point to the same NumberFormatInfo, and MatchesFormattedText detects this by
    ''' reference to skip its second pass.
    ''' </summary>
    Friend Sub New(pThousandsSeparator As String, pDecimalSeparator As String)
        Me.NumberFormatInfo = New NumberFormatInfo
        Me.NumberFormatInfo.NumberDecimalSeparator = pDecimalSeparator
        Me.NumberFormatInfo.CurrencyDecimalSeparator = pDecimalSeparator
        Me.NumberFormatInfo.NumberGroupSeparator = pThousandsSeparator
        Me.NumberFormatInfo.CurrencyGroupSeparator = pThousandsSeparator
        Me.NumberFormatInfo.PercentDecimalSeparator = pDecimalSeparator
        Me.NumberFormatInfo.PercentGroupSeparator = pThousandsSeparator
        Me.CurrencyFormatInfo = Me.NumberFormatInfo
    End Sub

    ''' <summary>
    ''' Builds two independent format objects, so text may match under either separator pair; each
    ''' object applies its pair to number, currency and percent patterns alike.
    ''' </summary>
    Friend Sub New(pNumberThousandsSeparator As String, pNumberDecimalSeparator As String, pCurrencyThousandsSeparator As String, pCurrencyDecimalSeparator As String)
        Me.NumberFormatInfo = New NumberFormatInfo
        Me.NumberFormatInfo.NumberDecimalSeparator = pNumberDecimalSeparator
        Me.NumberFormatInfo.CurrencyDecimalSeparator = pNumberDecimalSeparator
        Me.NumberFormatInfo.NumberGroupSeparator = pNumberThousandsSeparator
        Me.NumberFormatInfo.CurrencyGroupSeparator = pNumberThousandsSeparator
        Me.NumberFormatInfo.PercentDecimalSeparator = pNumberDecimalSeparator
        Me.NumberFormatInfo.PercentGroupSeparator = pNumberThousandsSeparator
        Me.CurrencyFormatInfo = New NumberFormatInfo
        Me.CurrencyFormatInfo.NumberDecimalSeparator = pCurrencyDecimalSeparator
        Me.CurrencyFormatInfo.CurrencyDecimalSeparator = pCurrencyDecimalSeparator
        Me.CurrencyFormatInfo.NumberGroupSeparator = pCurrencyThousandsSeparator
        Me.CurrencyFormatInfo.CurrencyGroupSeparator = pCurrencyThousandsSeparator
        Me.CurrencyFormatInfo.PercentDecimalSeparator = pCurrencyDecimalSeparator
        Me.CurrencyFormatInfo.PercentGroupSeparator = pCurrencyThousandsSeparator
    End Sub

    Friend Function MatchesFormattedText(pValue As Double, pFormatString As String, pText As String) As Boolean
        ' A case-insensitive "d" format is refused up front: the value is only logged in debug
        ' mode and the result is False.
        If String.CompareOrdinal(pFormatString.ToLower, "d") = 0 Then
            If RuntimeContext.IsDebugModeEnabled = True Then
                DebuggingContext.DumpText("QlikSenseExtractor_ObjectUrl", String.Format("Attempting to format '{0}' with '{1}'", pValue, pFormatString))
            End If
            Return False
        End If
        Dim lText As String = pText
        ' When the value is negative but rounds to zero at the format's precision, minus signs are
        ' stripped from the text so a rendering like "-0.00" can be compared with the zero
        ' candidate without its sign.
        If pValue < 0 AndAlso TruncateNumber(pValue, pFormatString, Me.NumberFormatInfo).Contains(0) AndAlso lText.Contains("-") = True Then
            lText = lText.Replace("-", String.Empty)
        End If
        If String.CompareOrdinal(pValue.ToString(pFormatString, Me.NumberFormatInfo), lText) = 0 Then
            Return True
        Else
            ' Falls back to the rounded Decimal candidates, which cover Double values whose binary
            ' form sits just below a rounding midpoint.
            For Each lNumber As Decimal In TruncateNumber(pValue, pFormatString, Me.NumberFormatInfo)
                If String.CompareOrdinal(lNumber.ToString(pFormatString, Me.NumberFormatInfo), lText) = 0 Then Return True
            Next
        End If
        ' Reference comparison, true only after the four-separator constructor.
        If Me.CurrencyFormatInfo IsNot Me.NumberFormatInfo Then
            If String.CompareOrdinal(pValue.ToString(pFormatString, Me.CurrencyFormatInfo), lText) = 0 Then
                Return True
            Else
                For Each lNumber As Decimal In TruncateNumber(pValue, pFormatString, Me.CurrencyFormatInfo)
                    If String.CompareOrdinal(lNumber.ToString(pFormatString, Me.CurrencyFormatInfo), lText) = 0 Then Return True
                Next
            End If
        End If
        Return False
    End Function

    Private Function TruncateNumber(pNumber As Double, pFormatString As String, pNumberFormatInfo As NumberFormatInfo) As IEnumerable(Of Decimal)
        Dim lDecimalPart As Decimal = 0
        Dim lTruncatedNumber As Decimal = 0
        Dim lNumbers As New List(Of Decimal)
        Dim lDecimalPlaces As Int16 = System.Int16.MinValue
        lDecimalPlaces = Me.GetNumberOfDecimalPlaces(pFormatString, pNumberFormatInfo)
        ' Percent formats multiply by 100, so two extra places are kept; for "P1" the probe yields
        ' one place and rounding uses three.
        If FormattingSupporter.FormatStringContainsUnescaped(pFormatString, New String() {"P", "p", "%"}) = True Then lDecimalPlaces += 2S
        ' Convert.ToDecimal keeps about 15 significant digits, so this is the small error that
        ' conversion introduced; subtracting it below gives a second candidate nearer the Double's
        ' stored value.
        lDecimalPart = Convert.ToDecimal(Convert.ToDecimal(pNumber) - pNumber)
        ' Decimal.Round accepts at most 28 places. Example: 2.675 with "N2" converts to Decimal
        ' 2.675 and rounds away from zero to 2.68.
        lTruncatedNumber = Decimal.Round(Convert.ToDecimal(pNumber), Math.Min(28, lDecimalPlaces), MidpointRounding.AwayFromZero)
        ' Duplicates are skipped, so the list holds one or two candidates.
        If Not lNumbers.Contains(lTruncatedNumber) Then lNumbers.Add(lTruncatedNumber)
        lTruncatedNumber = Decimal.Round(Convert.ToDecimal(pNumber) - lDecimalPart, Math.Min(28, lDecimalPlaces), MidpointRounding.AwayFromZero)
        If Not lNumbers.Contains(lTruncatedNumber) Then lNumbers.Add(lTruncatedNumber)
        Return New System.Collections.ObjectModel.ReadOnlyCollection(Of Decimal)(lNumbers)
    End Function

    Private Function GetNumberOfDecimalPlaces(pFormatString As String, pNumberFormatInfo As NumberFormatInfo) As Byte
        ' Twenty-eight ones fill every place a Decimal can show, so the digits printed after the
        ' separator equal the format's precision.
        Const BigNumber As Decimal = 0.1111111111111111111111111111D
        Dim lCharacter As Char = Chr(0)
        Dim lIndex As Int16 = System.Int16.MinValue
        Dim lText As String = BigNumber.ToString(pFormatString, pNumberFormatInfo)
        Dim lCount As Int32 = 0      'number of places to the right of the decimal point
        ' Counts consecutive digits after the first number decimal separator; for "N2" the text
        ' "0.11" gives 2, and a format that prints no separator gives 0.
        lIndex = CType(lText.IndexOf(pNumberFormatInfo.NumberDecimalSeparator), Int16)
        If lIndex >= 0 Then
            Do
                lIndex += 1S
                If lIndex > lText.Length - 1 Then Exit Do
                lCharacter = lText.Chars(lIndex)
                If lCharacter >= "0"c AndAlso lCharacter <= "9"c Then
                    lCount += 1
                Else
                    Exit Do
                End If
            Loop
        End If
        Return CType(lCount, Byte)
    End Function

End Class
End Namespace
