' Decides equality by the designer's rules: two Nothing values are equal, one Nothing is not,
' entities match by Id, types by FullName, and anything else falls back to Visual Basic's
' late-bound = comparison.
Imports QuabeTor.Interop

Namespace Data
  Friend Class DataSupporter

    Friend Shared Function AreValuesEqual(pValue1 As Object, pValue2 As Object) As Boolean
      If pValue1 Is Nothing AndAlso pValue2 Is Nothing Then
        Return True
      End If

      If pValue1 Is Nothing AndAlso pValue2 IsNot Nothing Then
        Return False
      End If

      If pValue1 IsNot Nothing AndAlso pValue2 Is Nothing Then
        Return False
      End If

      If TypeOf pValue1 Is EntityStructure AndAlso TypeOf pValue2 Is EntityStructure Then
        ' Two distinct entity instances with the same Id count as equal.
        Return CType(pValue1, EntityStructure).Id = CType(pValue2, EntityStructure).Id
      End If

      If TypeOf pValue1 Is Type AndAlso TypeOf pValue2 Is Type Then
        Return CType(pValue1, Type).FullName = CType(pValue2, Type).FullName
      End If

      If pValue1 = pValue2 Then
        Return True
      End If

      Return False
    End Function

  End Class
End Namespace
