Namespace Data

    ''' <summary>
    ''' Provides handy methods in the context of mathematical operations.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class MathSupporter

        ''' <summary>
        ''' Gets the next 64-bit signed integer that is greater than a specified double-precision floating-point number.
        ''' </summary>
        ''' <param name="pValue">
        ''' A double-precision floating-point number.
        ''' </param>
        ''' <remarks></remarks>
        Friend Shared Function GetNextInt64(ByVal pValue As Double) As Int64

            ' Convert.ToInt64 rounds to the nearest integer, so equality holds only for whole
            ' numbers. That gives 3.0 → 4 by adding one, and 3.2 → 4 and -2.5 → -2 by ceiling. NaN
            ' and values outside the Int64 range throw OverflowException.
            If Convert.ToInt64(pValue) = pValue Then
                Return Convert.ToInt64(pValue) + 1

            Else
                Return CLng(Math.Ceiling(pValue))

            End If

        End Function

    End Class

End Namespace
