Imports System.Drawing

Namespace Data
	Friend Class DataSupporter

#Region "Methods"

#Region "DataSupporter - AreEqual"
		''' <summary>
		''' Gets the equality of both values.
		''' </summary>
		Friend Shared Function AreEqual(pValue1 As Object, pValue2 As Object) As Boolean
			If ((pValue1 Is Nothing = True) AndAlso (pValue2 Is Nothing = False)) Then
				'First value is nothing, second one is set
				Return False
			ElseIf ((pValue1 Is Nothing = False) AndAlso (pValue2 Is Nothing = True)) Then
				'First value is set, second one is nothing
				Return False
			ElseIf ((pValue1 Is Nothing = True) AndAlso (pValue2 Is Nothing = True)) Then
				'Both values are nothing
				Return True
			ElseIf ((TypeOf (pValue1) Is Byte()) AndAlso (TypeOf (pValue2) Is Byte())) Then
				'Compare both byte arrays by using a sequence comparison
				Return CType(pValue1, Byte()).SequenceEqual(CType(pValue2, Byte()))
			ElseIf ((TypeOf (pValue1) Is Type) AndAlso (TypeOf (pValue2) Is Type)) Then
				'Compare both types
				Return (CType(pValue1, Type) Is CType(pValue2, Type))
			ElseIf ((TypeOf (pValue1) Is IEnumerable) AndAlso (TypeOf (pValue2) Is IEnumerable)) Then
				'Compare both ienumerables
				Return AreEqual(CType(pValue1, IEnumerable), CType(pValue2, IEnumerable))
			ElseIf ((TypeSupporter.IsOfNumericType(pValue1) = True) AndAlso (TypeSupporter.IsOfNumericType(pValue2) = True)) Then
				'Both values are of a numeric type. Compare them as primitives (avoid different integer sizes)
				Return (pValue1 = pValue2)
			Else
				Return ((ConvertToNativeType(pValue1)).Equals(ConvertToNativeType(pValue2)))
			End If
		End Function
		''' <summary>
		''' Gets the equality of both values.
		''' </summary>
		Friend Shared Function AreEqual(pValue1 As IEnumerable, pValue2 As IEnumerable) As Boolean
			Dim lCast1 As IEnumerable(Of Object) = Nothing
			Dim lCast2 As IEnumerable(Of Object) = Nothing
			If ((pValue1 Is Nothing = True) AndAlso (pValue2 Is Nothing = False)) Then
				'First value is nothing, second one is set
				Return False
			ElseIf ((pValue1 Is Nothing = False) AndAlso (pValue2 Is Nothing = True)) Then
				'First value is set, second one is nothing
				Return False
			ElseIf ((pValue1 Is Nothing = True) AndAlso (pValue2 Is Nothing = True)) Then
				'Both values are nothing
				Return True
			Else
				lCast1 = pValue1.Cast(Of Object)()
				lCast2 = pValue2.Cast(Of Object)()
				If (lCast1.Count <> lCast2.Count) Then
					Return False
				Else
					For i As Integer = 0 To lCast1.Count - 1
						If (AreEqual(lCast1(i), lCast2(i)) = False) Then
							Return False
						End If
					Next
					Return True
				End If
			End If
		End Function
		''' <summary>
		''' Gets the equality of both values.
		''' </summary>
		Friend Shared Function AreEqual(pValue1 As List(Of String), pValue2 As List(Of String)) As Boolean
			If ((pValue1 Is Nothing = True) AndAlso (pValue2 Is Nothing = False)) Then
				'First value is nothing, second one is set
				Return False
			ElseIf ((pValue1 Is Nothing = False) AndAlso (pValue2 Is Nothing = True)) Then
				'First value is set, second one is nothing
				Return False
			ElseIf ((pValue1 Is Nothing = True) AndAlso (pValue2 Is Nothing = True)) Then
				'Both values are nothing
				Return True
			ElseIf (pValue1.Count <> pValue2.Count) Then
				Return False
			Else
				For i As Integer = 0 To pValue1.Count - 1
					If (pValue1(i) <> pValue2(i)) Then
						Return False
					End If
				Next
				Return True
			End If
		End Function
		''' <summary>
		''' Gets the equality of both values.
		''' </summary>
		Friend Shared Function AreEqual(pValue1 As List(Of Long), pValue2 As List(Of Long)) As Boolean
			If ((pValue1 Is Nothing = True) AndAlso (pValue2 Is Nothing = False)) Then
				'First value is nothing, second one is set
				Return False
			ElseIf ((pValue1 Is Nothing = False) AndAlso (pValue2 Is Nothing = True)) Then
				'First value is set, second one is nothing
				Return False
			ElseIf ((pValue1 Is Nothing = True) AndAlso (pValue2 Is Nothing = True)) Then
				'Both values are nothing
				Return True
			ElseIf (pValue1.Count <> pValue2.Count) Then
				Return False
			Else
				For i As Integer = 0 To pValue1.Count - 1
					If (pValue1(i) <> pValue2(i)) Then
						Return False
					End If
				Next
				Return True
			End If
		End Function
#End Region

#Region "GetIndexOf"
		Friend Shared Function GetIndexOf(pCollection As System.Collections.IEnumerable, pItem As Object) As Integer
			Dim lIndex As Integer = 0
			For Each lKey In pCollection
				If (lKey.Equals(pItem) = True) Then
					Return lIndex
				End If
				lIndex += 1
			Next
			Return Integer.MinValue
		End Function
#End Region

#Region "DataSupporter - ConvertToArray"
		''' <summary>
		''' Converts a list to an array.
		''' </summary>
		Friend Shared Function ConvertToArray(pList As IList, pElementType As Type) As Array
			Dim pTargetList As IList = Activator.CreateInstance(GetType(List(Of )).MakeGenericType(pElementType))
			Dim pTargetArray As Array = Array.CreateInstance(pElementType, pList.Count)
			For Each lItem In pList
				'Add item and convert it
				If (lItem.GetType.IsEnum = True AndAlso pElementType.IsEnum = True) Then
					pTargetList.Add(Convert.ChangeType(Convert.ChangeType(lItem, lItem.GetType.GetEnumUnderlyingType), pElementType.GetEnumUnderlyingType))
				ElseIf (lItem.GetType.IsEnum = True AndAlso pElementType.IsEnum = False) Then
					pTargetList.Add(Convert.ChangeType(Convert.ChangeType(lItem, lItem.GetType.GetEnumUnderlyingType), pElementType))
				ElseIf (lItem.GetType.IsEnum = False AndAlso pElementType.IsEnum = True) Then
					pTargetList.Add(Convert.ChangeType(lItem, pElementType.GetEnumUnderlyingType))
				ElseIf (lItem.GetType.IsEnum = False AndAlso pElementType.IsEnum = False) Then
					pTargetList.Add(Convert.ChangeType(lItem, pElementType))
				End If
			Next
			pTargetList.CopyTo(pTargetArray, 0)
			Return pTargetArray
		End Function
#End Region

#Region "DataSupporter - ContainsAny"
		''' <summary>
		''' Gets whether the list of data contains any of given values.
		''' </summary>
		Friend Shared Function ContainsAny(pValues As IEnumerable, pCheckValues As IEnumerable) As Boolean
			For Each lValue In pValues
				For Each lCheckValue In pCheckValues
					If (AreEqual(lValue, lCheckValue) = True) Then
						Return True
					End If
				Next
			Next
			Return False
		End Function
#End Region

#Region "DataSupporter - ConvertToNativeType"
		''' <summary>
		''' Converts the value to a native data type.
		''' </summary>
		Friend Shared Function ConvertToNativeType(pValue As Object) As Object
			Dim lPropertyType As Type = Nothing
			Dim lList As List(Of Object) = Nothing
			If (pValue Is Nothing = True) Then
				Return Nothing
			End If
			lPropertyType = pValue.GetType
			With lPropertyType
				If (.IsEnum = True) Then
					Return Convert.ChangeType(pValue, .GetEnumUnderlyingType)
				Else
					If ((.IsArray = True) OrElse (GetType(IEnumerable).IsAssignableFrom(lPropertyType) = True)) Then
						lList = New List(Of Object)
						For Each lItem In DirectCast(pValue, IEnumerable)
							lList.Add(ConvertToNativeType(lItem))
						Next
					End If
					If (TypeOf (pValue) Is Color) Then
						Return Color.FromArgb(CType(pValue, Color).ToArgb)
					Else
						Return pValue
					End If
				End If
			End With
		End Function
#End Region
#Region "DataSupporter - ConvertTo"
		Friend Shared Function ConvertTo(Of T)(pValue As Object) As T
			Return CType(ConvertTo(pValue, GetType(T)), T)
		End Function
		Friend Shared Function ConvertTo(pValue As Object, pTargetType As Type) As Object
			If (pValue Is Nothing = True) Then
				Return Nothing
			ElseIf (pValue.GetType Is pTargetType = True) Then
				Return pValue
			Else
				Try
					If ((pTargetType Is GetType(Double)) AndAlso (pValue.GetType Is GetType(Date))) Then
						Return Convert.ToDateTime(pValue).ToOADate
					ElseIf ((TypeSupporter.IsNumericType(pValue.GetType) = True) AndAlso (pTargetType Is GetType(Date))) Then
						Return Date.FromOADate(Convert.ToDouble(pValue))
					ElseIf (pTargetType Is GetType(String)) Then
						Return pValue.ToString
					ElseIf ((pTargetType Is GetType(Guid)) AndAlso (pValue.GetType Is GetType(String))) Then
						Return New Guid(pValue.ToString)
					Else
						Return pValue
					End If
				Catch ex As Exception
					Throw New Exception("The value '" & pValue.ToString & "' (type '" & pValue.GetType.Name & "') could not be converted to type '" & pTargetType.Name & "'.")
				End Try
			End If
		End Function
#End Region

#Region "DataSupporter - IsValidOleAutDateTime"
		''' <summary>
		''' Gets whether the value is a ole aut date.
		''' </summary>
		Friend Shared Function IsValidOleAutDateTime(pValue As Double) As Boolean
			If (Double.IsNaN(pValue) = True) Then
				'Value is no real number at all.
				Return False
			ElseIf (pValue < -657435D) Then
				'Value is not big enough (in comparison to "1.1.0100")
				Return False
			ElseIf (pValue > 2958465.99999999D) Then
				'Value is too big (in comparison to "31.12.9999")
				Return False
			Else
				Return True
			End If
		End Function
#End Region

		Friend Shared Function GetFirstNonNothing(ParamArray pValues As Object()) As Object
			For Each lValue In pValues
				If (lValue Is Nothing = False) Then
					Return lValue
				End If
			Next
			Return Nothing
		End Function


#End Region

	End Class
End Namespace
