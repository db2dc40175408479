' Compares two interop values structurally, recursing through structures, interop collections and
' ordinary sequences. Structures are compared through IsEqualTo, which calls back here for each
' property, so the two form one mutually recursive walk.
Imports System.Reflection

Public Class InteropSupporter
    ''' <summary>
    ''' Checks run in a fixed order: nulls, structure pairs, interop collection pairs, then an exact
    ''' runtime-type match for everything else. So Integer 1 against Long 1 is False rather than a
    ''' numeric comparison. A pair of any type not handled below, such as Char, throws instead of
    ''' returning False.
    ''' </summary>
    Public Shared Function AreValuesEqual(ByVal pValue1 As Object, ByVal pValue2 As Object) As Boolean
        Dim _Enumerator1 As IEnumerable = Nothing
        Dim _Enumerator2 As IEnumerable = Nothing
        Dim _Collection1 As IInteropStructureCollection = Nothing
        Dim _Collection2 As IInteropStructureCollection = Nothing

        If pValue1 Is Nothing AndAlso pValue2 Is Nothing Then
            Return True
        ElseIf pValue1 Is Nothing AndAlso pValue2 IsNot Nothing Then
            Return False
        ElseIf pValue1 IsNot Nothing AndAlso pValue2 Is Nothing Then
            Return False
        ElseIf TypeOf pValue1 Is InteropStructure AndAlso TypeOf pValue2 Is InteropStructure Then
            Return DirectCast(pValue1, InteropStructure).IsEqualTo(DirectCast(pValue2, InteropStructure))
        ElseIf TypeOf pValue1 Is IInteropStructureCollection AndAlso TypeOf pValue2 Is IInteropStructureCollection Then
            _Collection1 = pValue1
            _Collection2 = pValue2

            If _Collection1.Count <> _Collection2.Count Then
                Return False
            Else
                For Counter = 0 To _Collection1.Count - 1
                    If Not AreValuesEqual(_Collection1(Counter), _Collection2(Counter)) Then Return False
                Next
                Return True
            End If
        Else
            If Not pValue1.GetType Is pValue2.GetType Then
                Return False
            ElseIf pValue1.GetType.IsEnum Then
                ' Enums compare by underlying numeric value; both sides share one enum type here,
                ' so the two conversions target the same type.
                Return Convert.ChangeType(pValue1, pValue1.GetType.GetEnumUnderlyingType) = Convert.ChangeType(pValue2, pValue2.GetType.GetEnumUnderlyingType)
            ElseIf GetType(IEnumerable).IsAssignableFrom(pValue1.GetType) AndAlso Not TypeOf pValue1 Is String AndAlso _
                    Not (pValue1.GetType.IsArray AndAlso pValue1.GetType.GetElementType Is GetType(Byte)) AndAlso _
                    GetType(IEnumerable).IsAssignableFrom(pValue2.GetType) AndAlso Not TypeOf pValue2 Is String AndAlso _
                    Not (pValue2.GetType.IsArray AndAlso pValue2.GetType.GetElementType Is GetType(Byte)) Then
                _Enumerator1 = pValue1
                _Enumerator2 = pValue2

                If GetCount(_Enumerator1) <> GetCount(_Enumerator2) Then
                    Return False
                Else
                    ' Elements are fetched by position through ElementAtOrDefault, so both
                    ' sequences must yield the same items each time they are enumerated.
                    For Counter = 0 To GetCount(_Enumerator1) - 1
                        If Not AreValuesEqual(_Enumerator1.Cast(Of Object).ElementAtOrDefault(Counter), _Enumerator2.Cast(Of Object).ElementAtOrDefault(Counter)) Then Return False
                    Next
                    Return True
                End If
            Else
                Select Case pValue1.GetType
                    Case GetType(Boolean), GetType(Byte), GetType(Short), GetType(Integer), GetType(Long), GetType(Single), GetType(Double), GetType(Decimal), GetType(String), GetType(Date), GetType(TimeSpan), GetType(Guid)
                        Return pValue1 = pValue2
                    Case GetType(Byte())
                        Return Convert.ToBase64String(DirectCast(pValue1, Byte())) = Convert.ToBase64String(DirectCast(pValue2, Byte()))
                    Case GetType(System.Drawing.Color)
                        ' ARGB comparison ignores color names, so a named color and one built from
                        ' the same four channel values compare equal.
                        Return DirectCast(pValue1, System.Drawing.Color).ToArgb = DirectCast(pValue2, System.Drawing.Color).ToArgb
                    Case Else
                        Throw New Exception("Values of type '" & pValue1.GetType.Name & "' cannot be compared.")
                End Select
            End If
        End If
    End Function
    ''' <summary>
    ''' Counts by walking the whole enumerator; nothing is cached, so each call enumerates the
    ''' sequence again.
    ''' </summary>
    Private Shared Function GetCount(ByVal pEnumerable As IEnumerable) As Integer
        Dim _Counter As Integer = Integer.MinValue
        Dim _Enumerator As System.Collections.IEnumerator

        _Counter = 0
        _Enumerator = pEnumerable.GetEnumerator
        Do While _Enumerator.MoveNext
            _Counter += 1
        Loop
        _Enumerator = Nothing

        Return _Counter
    End Function
End Class
