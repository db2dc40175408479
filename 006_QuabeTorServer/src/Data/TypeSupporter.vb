' Provides shared checks for type assignability and for whether a value or type counts as numeric.
Namespace Data
  Friend Class TypeSupporter

#Region "Methods"

    ''' <summary>
    ''' True when a value of pCheckType can be assigned to a variable of pType; swapping the
    ''' arguments reverses the meaning.
    ''' </summary>
    Friend Shared Function IsCompatible(pCheckType As Type, pType As Type) As Boolean
      Return pType.IsAssignableFrom(pCheckType)
    End Function
    Friend Shared Function IsOfNumericType(pValue As Object) As Boolean

      ' Check paramters
      If pValue Is Nothing Then Return False

      ' Check if the value is numeric
      Return IsNumericType(pValue.GetType)

    End Function
    Friend Shared Function IsNumericType(pType As Type) As Boolean
      Select Case pType
        ' Only these exact types match; SByte, UShort, UInteger, ULong and derived types return
        ' False.
        Case GetType(Byte), GetType(Short), GetType(Integer), GetType(Long), GetType(Single), GetType(Double), GetType(Decimal)
          Return True
      End Select
      Return False
    End Function

#End Region

  End Class
End Namespace
