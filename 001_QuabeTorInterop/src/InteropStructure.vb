' Gives interop data classes reflection-based access to the properties marked with
' InteropStructurePropertyAttribute, split into plain values (GetProperties) and structure
' collections (GetCollectionPropertyInfos). Equality, expression gathering, deep cloning and JSON
' serialization all walk the object graph through these two lists, recursing into nested
' structures and collection items. Both lists are rebuilt by reflection on each call, so nothing
' is cached between calls.
Imports System.Reflection

Public MustInherit Class InteropStructure
    Implements IInteropObject
    ''' <summary>
    ''' Returns the first marked non-collection property with exactly this name, compared
    ''' case-sensitively, or Nothing when there is none.
    ''' </summary>
    Public Function GetProperty(ByVal pName As String) As InteropStructureProperty
        For Each _Property In GetProperties()
            If _Property.Name = pName Then
                Return _Property
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Groups properties by declaring type, then reverses the type order, so the type listed last
    ''' by reflection contributes first while each group keeps reflection's order. If reflection
    ''' yields LanguageStructure's Code and Name before properties declared on RootEntityStructure,
    ''' the result starts with the RootEntityStructure ones, then Code, then Name. This order sets
    ''' the JSON field order and the order in which values are assigned on deserialization.
    ''' </summary>
    Public Function GetProperties() As IEnumerable(Of InteropStructureProperty)
        Dim _Types As New List(Of Type)
        Dim _Results As New List(Of InteropStructureProperty)
        Dim _ResultsByType As New Dictionary(Of Type, List(Of InteropStructureProperty))
        For Each _PropertyInfo In Me.GetType.GetProperties
            If _PropertyInfo.GetCustomAttribute(Of InteropStructurePropertyAttribute) IsNot Nothing AndAlso _
                    Not GetType(IInteropStructureCollection).IsAssignableFrom(_PropertyInfo.PropertyType) Then
                If Not _Types.Contains(_PropertyInfo.DeclaringType) Then
                    _Types.Add(_PropertyInfo.DeclaringType)
                    _ResultsByType.Add(_PropertyInfo.DeclaringType, New List(Of InteropStructureProperty))
                End If
                _ResultsByType(_PropertyInfo.DeclaringType).Add(New InteropStructureProperty(Me, _PropertyInfo))
            End If
        Next

        _Types.Reverse()
        For Each _Type In _Types
            _Results.AddRange(_ResultsByType(_Type))
        Next
        Return _Results
    End Function

    Public Function GetCollectionPropertyInfo(ByVal pName As String) As PropertyInfo
        For Each _PropertyInfo In GetCollectionPropertyInfos()
            If _PropertyInfo.Name = pName Then
                Return _PropertyInfo
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Marked properties whose type implements IInteropStructureCollection, returned as raw
    ''' PropertyInfo in reflection order without regrouping.
    ''' </summary>
    Public Function GetCollectionPropertyInfos() As IEnumerable(Of PropertyInfo)
        Dim _Results As New List(Of PropertyInfo)
        For Each _PropertyInfo In Me.GetType.GetProperties
            If _PropertyInfo.GetCustomAttribute(Of InteropStructurePropertyAttribute) IsNot Nothing AndAlso _
                    GetType(IInteropStructureCollection).IsAssignableFrom(_PropertyInfo.PropertyType) Then
                _Results.Add(_PropertyInfo)
            End If
        Next
        Return _Results
    End Function

    Public Function Serialize() As String Implements IInteropObject.Serialize
        Return JsonSerializer.SerializeToJson(Me)
    End Function

    ''' <summary>
    ''' Converts this same instance to T at run time; asking for a type the instance is not throws
    ''' an InvalidCastException.
    ''' </summary>
    Public Function CastAs(Of T As InteropStructure)() As T
        Return Me
    End Function

    ''' <summary>
    ''' Runtime types must match exactly, so a subclass never equals a base-class instance.
    ''' pStructure must not be Nothing; AreValuesEqual screens nulls before calling. SkipComparison
    ''' is consulted for plain properties but not for collections.
    ''' </summary>
    Public Function IsEqualTo(ByVal pStructure As InteropStructure) As Boolean
        If Not Me.GetType Is pStructure.GetType Then Return False

        For Each _Property In Me.GetProperties
            If Not _Property.PropertyInfo.GetCustomAttribute(Of InteropStructurePropertyAttribute).SkipComparison _
                    AndAlso Not InteropSupporter.AreValuesEqual(_Property.Value, pStructure.GetProperty(_Property.Name).Value) Then Return False
        Next
        For Each _PropertyInfo In Me.GetCollectionPropertyInfos
            If Not InteropSupporter.AreValuesEqual(_PropertyInfo.GetValue(Me), _
                        pStructure.GetCollectionPropertyInfo(_PropertyInfo.Name).GetValue(pStructure)) Then Return False
        Next

        Return True
    End Function

    Public Function GetAllExpressions() As IEnumerable(Of ExpressionStructure)
        Dim _Results As New List(Of ExpressionStructure)
        CollectExpressions(Me, _Results)
        Return _Results
    End Function
    ''' <summary>
    ''' Depth-first: reference properties are visited before collections. An ExpressionStructure is
    ''' collected without descending into it, other structures are searched recursively, and nulls
    ''' are skipped.
    ''' </summary>
    Private Shared Sub CollectExpressions(ByVal pStructure As InteropStructure, ByVal pResults As List(Of ExpressionStructure))
        For Each _Property In pStructure.GetProperties
            If _Property.IsReference AndAlso _Property.Value IsNot Nothing Then
                If TypeOf _Property.Value Is ExpressionStructure Then
                    pResults.Add(_Property.Value)
                Else
                    CollectExpressions(_Property.Value, pResults)
                End If
            End If
        Next

        For Each _PropertyInfo In pStructure.GetCollectionPropertyInfos
            For Each _Item In DirectCast(_PropertyInfo.GetValue(pStructure), IList)
                If _Item IsNot Nothing Then
                    If TypeOf _Item Is ExpressionStructure Then
                        pResults.Add(_Item)
                    Else
                        CollectExpressions(_Item, pResults)
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Creates the clone through the runtime type's parameterless constructor and deep-copies
    ''' nested structures. Other values are assigned as they are, so a mutable value such as an
    ''' array ends up shared by original and clone.
    ''' </summary>
    Public Function GetRawClone() As InteropStructure
        Dim _PropertyValue As Object = Nothing
        Dim _PropertyCollection As Object = Nothing
        Dim _Clone As InteropStructure = Nothing

        'create the clone
        _Clone = Activator.CreateInstance(Me.GetType)

        'copy the properties
        For Each _Property In Me.GetProperties
            _PropertyValue = _Property.Value
            If _PropertyValue Is Nothing Then
                _Property.PropertyInfo.SetValue(_Clone, Nothing)
            ElseIf TypeOf _PropertyValue Is InteropStructure Then
                _Property.PropertyInfo.SetValue(_Clone, DirectCast(_PropertyValue, InteropStructure).GetRawClone)
            Else
                _Property.PropertyInfo.SetValue(_Clone, _PropertyValue)
            End If
        Next

        'copy the collections
        For Each _PropertyInfo In Me.GetCollectionPropertyInfos
            _PropertyValue = _PropertyInfo.GetValue(Me)
            If _PropertyValue Is Nothing Then
                _PropertyInfo.SetValue(_Clone, Nothing)
            Else
                ' The clone keeps its constructor-made collection, which is cleared and refilled,
                ' because collection properties such as LibraryReportDocumentStructure.Users have
                ' no setter.
                _PropertyCollection = _PropertyInfo.GetValue(_Clone)
                _PropertyCollection.Clear()
                For Each _PropertyItem In _PropertyValue
                    If _PropertyItem Is Nothing Then
                        _PropertyCollection.Add(Nothing)
                    ElseIf TypeOf _PropertyItem Is InteropStructure Then
                        _PropertyCollection.Add(DirectCast(_PropertyItem, InteropStructure).GetRawClone)
                    Else
                        _PropertyCollection.Add(_PropertyItem)
                    End If
                Next
            End If
        Next

        Return _Clone
    End Function
End Class
