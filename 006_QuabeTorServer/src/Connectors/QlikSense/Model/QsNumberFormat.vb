' Turns a layout's number-format object (qType, qFmt, qnDec, qDec, qThou) into an immutable
' QsNumberFormat. The only way to build one is FromNumFormatJsonObject, which maps the type code
' and passes the other values through the private constructor, so the field initializers are
' always overwritten. The Has properties tell callers whether an optional string was given, since
' an absent key arrives as an empty string.
Imports QuabeTor.Server.Json

Namespace Connectors.QlikSense.Model
  Friend Class QsNumberFormat

#Region "Properties"
    Private _Type As QsNumberFormatType = QsNumberFormatType.UnknownType
    Friend ReadOnly Property Type As QsNumberFormatType
      Get
        Return _Type
      End Get
    End Property

    Private _FormatString As String = String.Empty
    Friend ReadOnly Property FormatString As String
      Get
        Return _FormatString
      End Get
    End Property
    Friend ReadOnly Property HasFormatString As Boolean
      Get
        ' True only for a non-empty string; a Nothing string also compares equal to String.Empty
        ' in VB, so it reads as False too.
        If FormatString = String.Empty Then Return False Else Return True
      End Get
    End Property

    Private _NumberOfDecimals As Integer = Integer.MinValue
    Friend ReadOnly Property NumberOfDecimals As Integer
      Get
        Return _NumberOfDecimals
      End Get
    End Property

    Private _CustomDecimalSeparator As String = String.Empty
    Friend ReadOnly Property CustomDecimalSeparator As String
      Get
        Return _CustomDecimalSeparator
      End Get
    End Property
    Friend ReadOnly Property HasCustomDecimalSeparator As Boolean
      Get
        If CustomDecimalSeparator = String.Empty Then Return False Else Return True
      End Get
    End Property

    Private _CustomThousandsSeparator As String = String.Empty
    Friend ReadOnly Property CustomThousandsSeparator As String
      Get
        Return _CustomThousandsSeparator
      End Get
    End Property
    Friend ReadOnly Property HasCustomThousandsSeparator As Boolean
      Get
        If CustomThousandsSeparator = String.Empty Then Return False Else Return True
      End Get
    End Property
#End Region

#Region "Construction"
    Private Sub New(ByVal pType As QsNumberFormatType, ByVal pFormatString As String, ByVal pNumberOfDecimals As Integer, ByVal pCustomDecimalSeparator As String, ByVal pCustomThousandsSeparator As String)
      _Type = pType
      _FormatString = pFormatString
      _NumberOfDecimals = pNumberOfDecimals
      _CustomDecimalSeparator = pCustomDecimalSeparator
      _CustomThousandsSeparator = pCustomThousandsSeparator
    End Sub
#End Region

#Region "Methods"
    Friend Shared Function FromNumFormatJsonObject(ByVal pObject As JsonObject) As QsNumberFormat
      Dim lType As QsNumberFormatType = QsNumberFormatType.UnknownType
      ' Type codes compare case-insensitively, so "TS" and "ts" both give TimeStampType. A missing
      ' qType reads as an empty string and matches no case, so it throws, as does any unlisted
      ' code.
      Select Case pObject.GetString("qType", "").ToLower
        Case "u" : lType = QsNumberFormatType.UnknownType
        Case "a" : lType = QsNumberFormatType.AsciiType
        Case "i" : lType = QsNumberFormatType.IntegerType
        Case "r" : lType = QsNumberFormatType.RealType
        Case "f" : lType = QsNumberFormatType.FixType
        Case "m" : lType = QsNumberFormatType.MoneyType
        Case "d" : lType = QsNumberFormatType.DateType
        Case "t" : lType = QsNumberFormatType.TimeType
        Case "ts" : lType = QsNumberFormatType.TimeStampType
        Case "iv" : lType = QsNumberFormatType.IntervalType
        Case Else : Throw New Exception("The number format type '" & pObject.GetString("qType", "").ToLower & "' is not supported.")
      End Select
      ' A missing qnDec gives 0 decimals. Missing qFmt, qDec or qThou give empty strings, which
      ' make the matching Has property False.
      Return New QsNumberFormat(lType, pObject.GetString("qFmt", ""), pObject.GetInt32("qnDec", 0), pObject.GetString("qDec", ""), pObject.GetString("qThou", ""))
    End Function
#End Region

  End Class
End Namespace
